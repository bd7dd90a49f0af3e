Imports Xunit

Public Class DocumentTests

    <Fact>
    Public Sub CreateShowsTheNewDocumentWithItsNumberAndCreator()
        Dim site As Site = Site.SignIn(1, 1, 1)
        site.PostBack("btnCreateDocument")
        Assert.Contains("Action=1&", site.Url.Query)
        Assert.Equal("New", site.Text("lbDocumentStatus"))
        ' The anchors require PF followed by exactly five digits, with nothing before or after.
        Assert.Matches("^PF\d{5}$", site.Text("lbDocumentNumber"))
        ' The closing and opening span tags tie the name to the Created by caption, and the two
        ' spaces between the names must match exactly.
        Assert.Contains("Created by: </span><span>Mali  Srisuk", site.Page)
        Assert.True(site.Shown("btnSave"))
        Assert.True(site.Shown("btnCancelDocment"))
        Assert.False(site.Shown("btnCreateDocument") OrElse site.Shown("btnSeachDocument") OrElse site.Shown("btnAppove") OrElse site.Shown("btnPrint"))
    End Sub

    <Fact>
    Public Sub SaveKeepsTheReferenceAndNoteAndMakesTheDocumentWorking()
        Dim site As Site = Site.SignIn(1, 1, 1)
        site.PostBack("btnCreateDocument")
        ' Day 31 with month 11 asks for a date that November doesn't have, so the day is expected
        ' back as 30.
        site.PostBack("btnSave", "txtInvoice=REF-12", "txtNote=Dough for Monday", "RdoDocs_DdlDay=31", "RdoDocs_DdlMonth=11")
        Assert.Contains("Action=2&", site.Url.Query)
        Assert.Equal("Working", site.Text("lbDocumentStatus"))
        Assert.Equal("REF-12", site.Fields()("txtInvoice"))
        Assert.Equal("Dough for Monday", site.Fields()("txtNote"))
        Assert.Equal("30", site.Fields()("RdoDocs_DdlDay"))
        Assert.Contains("Updated by: </span><span>Mali  Srisuk", site.Page)
        ' Once the document is Working, the material entry row must no longer carry display:none.
        Assert.DoesNotContain("display:none", site.Tag("trEdit"))
    End Sub

    <Fact>
    Public Sub ApproveMakesAWorkingDocumentApproved()
        Dim site As Site = Site.WorkingDocument()
        site.PostBack("btnAppove")
        Assert.Equal("Approved", site.Text("lbDocumentStatus"))
        Assert.Contains("Approve by: </span><span>Mali  Srisuk", site.Page)
    End Sub

    <Fact>
    Public Sub ApproveRefusesADocumentDatedAfterToday()
        Dim tomorrow As Date = Today.AddDays(1)
        Dim site As Site = Site.SignIn(1, 1, 1)
        site.PostBack("btnCreateDocument")
        ' Day, month and year are all sent, so the date stays tomorrow even when tomorrow falls in
        ' the next month or year.
        site.PostBack("btnSave", "RdoDocs_DdlDay=" & tomorrow.Day, "RdoDocs_DdlMonth=" & tomorrow.Month, "RdoDocs_DdlYear=" & tomorrow.Year)
        site.PostBack("btnAppove")
        Assert.Contains("dated after today", site.Text("msgResponse"))
        Assert.Equal("Working", site.Text("lbDocumentStatus"))
    End Sub

    <Fact>
    Public Sub CancelMakesTheDocumentCancelled()
        Dim site As Site = Site.WorkingDocument()
        site.PostBack("btnCancelDocment")
        Assert.Equal("Cancelled", site.Text("lbDocumentStatus"))
        Assert.Contains("Cancel by: </span><span>Mali  Srisuk", site.Page)
    End Sub

    <Fact>
    Public Sub AClerkMayNeitherApproveNorCancel()
        ' Staff 2 with role 2 may still create and save a document, but must not see approve or
        ' cancel.
        Dim site As Site = Site.SignIn(2, 2, 1)
        Assert.True(site.Shown("btnCreateDocument"))
        site.PostBack("btnCreateDocument")
        site.PostBack("btnSave")
        Assert.Equal("Working", site.Text("lbDocumentStatus"))
        Assert.False(site.Shown("btnAppove"))
        Assert.False(site.Shown("btnCancelDocment"))
    End Sub

    <Fact>
    Public Sub CreatesADocumentHoldingTheLinesOfTheRequestDocument()
        Dim site As Site = Site.SignIn(1, 1, 1)
        ' Action=4 with a request document's ids should create a fresh document, with a different
        ' hdfDocumentID, copying that document's lines and landing on Action=2.
        site.Open("Inventory/PrefinishDocument.aspx?Action=4&DocumentID=1&DocumentShopID=1&LangID=1&StaffID=1" & Site.Query)
        Assert.Contains("Action=2&", site.Url.Query)
        Assert.Equal("New", site.Text("lbDocumentStatus"))
        Assert.NotEqual("1", site.Fields()("hdfDocumentID"))
        Assert.Equal({"M001 Flour 5.00 kg", "M003 Egg 2.00 tray"}, site.Lines())
    End Sub

    <Fact>
    Public Sub RefusesToCreateFromADocumentThatIsNotThere()
        Dim site As Site = Site.SignIn(1, 1, 1)
        site.Open("Inventory/PrefinishDocument.aspx?Action=4&DocumentID=999&DocumentShopID=1&LangID=1&StaffID=1" & Site.Query)
        Assert.Contains("was not found", site.Text("msgResponse"))
        Assert.Equal("-", site.Text("lbDocumentStatus"))
    End Sub

    <Theory>
    <InlineData("btnSeachDocument", "SearchDocumentPrefinish.aspx?RequestFormID=PrefinishDocument&")>
    <InlineData("btnSearchRequestDocument", "SearchDocumentPrefinish.aspx?Action=4&RequestFormID=PrefinishDocument&")>
    <InlineData("btnSearchMaterial", "SearchMaterials.aspx?Action=2&RequestFormID=PrefinishDocument&")>
    <InlineData("btnPrint", "Report/CRReportTransferDocument.aspx?viewRPT=1&")>
    <InlineData("btnCreateDocumentfromTemplate", "SummaryPrefinishDocument.aspx?Load=4&")>
    Public Sub WindowButtonsOpenTheirScreenWithTheDocument(button As String, screen As String)
        ' DocumentQuery is read before the postback, so the expected script carries the ids of the
        ' document the button was clicked on.
        Dim site As Site = Site.WorkingDocument()
        Dim document As String = site.DocumentQuery()
        site.PostBack(button)
        ' The trailing ampersand stops a shorter id from matching the start of a longer one, e.g.
        ' DocumentShopID=1 inside DocumentShopID=12.
        Assert.Contains("window.open('" & screen & document & "&", site.Page)
    End Sub

End Class
