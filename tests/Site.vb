Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' The tests share the staff's documents, and opening the page discards the staff's new one: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A browser on the prefinish document page in its host (SITE_URL, else http://127.0.0.1:8080/).
Public Class Site
    Public Shared ReadOnly Address As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/")
    Public Const Query As String = "&StaffRoleID=1&InvenID=1"
    Private ReadOnly client As HttpClient
    Public Page As String
    Public Url As Uri

    Public Sub New()
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    End Sub

    ' Signs in with the stand-in and lands on the page.
    Public Shared Function SignIn(staffID As Integer, staffRoleID As Integer, langID As Integer) As Site
        Dim site As New Site
        site.Take(site.client.PostAsync(Address & "logout.aspx", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"StaffID", staffID}, {"StaffRoleID", staffRoleID}, {"LangID", langID}, {"InvenID", 1}})).Result)
        Return site
    End Function

    ' Signs in as the manager, creates a document and saves it: a working document.
    Public Shared Function WorkingDocument() As Site
        Dim site As Site = SignIn(1, 1, 1)
        site.PostBack("btnCreateDocument")
        site.PostBack("btnSave")
        Return site
    End Function

    Public Function Open(pathAndQuery As String) As HttpResponseMessage
        Return Take(client.GetAsync(Address & pathAndQuery).Result)
    End Function

    ' Posts the form back as a browser does when a control with that id fires, with some fields changed;
    ' a name given twice is sent twice.
    Public Sub PostBack(target As String, ParamArray changes() As String)
        changes = changes.Concat({"__EVENTTARGET=" & target, "__EVENTARGUMENT="}).ToArray()
        Dim form As New List(Of KeyValuePair(Of String, String))
        For Each field As KeyValuePair(Of String, String) In Fields()
            If Not changes.Any(Function(c) c.StartsWith(field.Key & "=")) Then form.Add(field)
        Next
        For Each change As String In changes
            form.Add(New KeyValuePair(Of String, String)(change.Split("="c)(0), change.Substring(change.IndexOf("="c) + 1)))
        Next
        Take(client.PostAsync(Url, New FormUrlEncodedContent(form)).Result)
    End Sub

    Private Function Take(response As HttpResponseMessage) As HttpResponseMessage
        Assert.True(response.IsSuccessStatusCode, response.RequestMessage.RequestUri.ToString() & " answered " & response.StatusCode)
        Url = If(response.RequestMessage.RequestUri, Url)
        Page = response.Content.ReadAsStringAsync().Result
        Return response
    End Function

    ' The fields that a browser sends: hidden and text inputs, selected options and text areas that aren't disabled.
    Public Function Fields() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Page, "<input (?=[^>]*type=""(?:hidden|text)"")[^>]*name=""([^""]+)""[^>]*>")
            result(input.Groups(1).Value) = Attribute(input.Value, "value")
        Next
        For Each list As Match In Regex.Matches(Page, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim selected As Match = Regex.Match(list.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If selected.Success AndAlso Not list.Value.Split(">"c)(0).Contains("disabled=") Then result(list.Groups(1).Value) = WebUtility.HtmlDecode(selected.Groups(1).Value)
        Next
        For Each area As Match In Regex.Matches(Page, "<textarea[^>]*name=""([^""]+)""[^>]*>\r?\n?(.*?)</textarea>", RegexOptions.Singleline)
            result(area.Groups(1).Value) = WebUtility.HtmlDecode(area.Groups(2).Value)
        Next
        Return result
    End Function

    Private Shared Function Attribute(tag As String, name As String) As String
        Dim found As Match = Regex.Match(tag, " " & name & "=""([^""]*)""")
        Return If(found.Success, WebUtility.HtmlDecode(found.Groups(1).Value), "")
    End Function

    ' The inner HTML of the element with that id.
    Public Function Text(id As String) As String
        Return Regex.Match(Page, "id=""" & id & """[^>]*>(.*?)</", RegexOptions.Singleline).Groups(1).Value.Trim()
    End Function

    ' The opening tag of the element with that id.
    Public Function Tag(id As String) As String
        Return Regex.Match(Page, "<[a-z]+ [^>]*id=""" & id & """[^>]*>").Value
    End Function

    Public Function Selected(listName As String) As String
        Return Regex.Match(Page, "<select name=""" & listName & """.*?<option selected=""selected"" value=""[^""]*"">([^<]*)<", RegexOptions.Singleline).Groups(1).Value
    End Function

    ' The lines table: code, name, amount and unit of each line.
    Public Function Lines() As List(Of String)
        Return Regex.Matches(Page, "<tr class=""row\d"">.*?(?:<a [^>]*>)?(\w+)(?:</a>)?</td> <td[^>]*>([^<]*)</td><td[^>]*>([^<]*)</td><td[^>]*>([^<]*)</td>").
            Select(Function(m) String.Join(" ", m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value, m.Groups(4).Value)).ToList()
    End Function

    Public Function Shown(buttonID As String) As Boolean
        Dim button As String = Tag(buttonID)
        Return button <> "" AndAlso Not button.Contains(" disabled=""disabled""") AndAlso Not button.Contains("display:none")
    End Function

    Public Function DocumentQuery() As String
        Return "DocumentID=" & Fields()("hdfDocumentID") & "&DocumentShopID=" & Fields()("hdfDocumentShopID")
    End Function

End Class
