Imports Xunit

''' <summary>
''' Checks the material lines of a working document. Typing a code, or returning from the search
''' window, fills the entry row; Save Material adds or rewrites a line; ticked lines are deleted; an
''' approved document's lines stay unchanged. Lines are read through Site.Lines as code, name,
''' amount and unit, in table order.
''' </summary>
Public Class MaterialLineTests

    ''' <summary>
    ''' Each code is posted as a txtCode change, which fills the entry row with amount 1.00 and the
    ''' material's default unit, and then saved as it is.
    ''' </summary>
    Private Shared Function WithLines(ParamArray codes() As String) As Site
        Dim site As Site = Site.WorkingDocument()
        For Each code As String In codes
            site.PostBack("txtCode", "txtCode=" & code)
            site.PostBack("btnSaveMaterial")
        Next
        Return site
    End Function

    <Fact>
    Public Sub TypedCodeFillsTheEntryRowOrShowsNoData()
        Dim site As Site = Site.WorkingDocument()
        site.PostBack("txtCode", "txtCode=M003")
        Assert.Equal("Egg", site.Text("lbMaterialName"))
        Assert.Equal("1.00", site.Fields()("txtAmount"))
        Assert.Equal("piece", site.Selected("ddlUnit"))
        Assert.Contains(">tray</option>", site.Page)
        Assert.True(site.Shown("btnSaveMaterial"))

        ' An unknown code must clear the row: No Data in red, amount 0.00, and no save button.
        site.PostBack("txtCode", "txtCode=X999")
        Assert.Equal("No Data", site.Text("lbMaterialName"))
        Assert.Contains("color:Red", site.Tag("lbMaterialName"))
        Assert.Equal("0.00", site.Fields()("txtAmount"))
        Assert.False(site.Shown("btnSaveMaterial"))
    End Sub

    <Fact>
    Public Sub MaterialChosenInTheSearchWindowFillsTheEntryRow()
        Dim site As Site = Site.WorkingDocument()
        ' Adding selMaterial and MaterialCode to the current query plays the search window's
        ' return of a chosen material.
        site.Open("Inventory/PrefinishDocument.aspx" & site.Url.Query & "&selMaterial=1&MaterialCode=M001")
        Assert.Equal("M001", site.Fields()("txtCode"))
        Assert.Equal("Flour", site.Text("lbMaterialName"))
        Assert.Equal("1.00", site.Fields()("txtAmount"))
        Assert.Equal("kg", site.Selected("ddlUnit"))
        Assert.True(site.Shown("btnSaveMaterial"))
    End Sub

    <Fact>
    Public Sub SaveMaterialAddsTheLine()
        Dim site As Site = Site.WorkingDocument()
        site.PostBack("txtCode", "txtCode=M001")
        ' An amount of 1250.5 in unit 2 should come back as 1,250.50 g, with grouped thousands and
        ' two decimals.
        site.PostBack("btnSaveMaterial", "txtAmount=1250.5", "ddlUnit=2")
        Assert.Equal({"M001 Flour 1,250.50 g"}, site.Lines())
        site.PostBack("txtCode", "txtCode=M005")
        ' Text returns raw inner HTML, so the ampersand is compared in its encoded form.
        Assert.Equal("Salt &amp; Pepper", site.Text("lbMaterialName"))
        site.PostBack("btnSaveMaterial")
        Assert.Equal({"M001 Flour 1,250.50 g", "M005 Salt &amp; Pepper 1.00 kg"}, site.Lines())
    End Sub

    <Fact>
    Public Sub SaveMaterialRefusesAnAmountOfZero()
        Dim site As Site = Site.WorkingDocument()
        site.PostBack("txtCode", "txtCode=M002")
        site.PostBack("btnSaveMaterial", "txtAmount=0")
        Assert.Contains("more than 0", site.Text("msgResponse"))
        Assert.Empty(site.Lines())
    End Sub

    <Fact>
    Public Sub EditStoresTheNewAmountAndUnitAndCancelLeavesTheLine()
        Dim site As Site = WithLines("M003", "M004")
        ' While a line is being edited, it leaves the table and sits in the entry row; saving puts
        ' it back in its old place, here as 3.00 tray.
        Dim editLink As String = Text.RegularExpressions.Regex.Match(site.Page, "href=""(PrefinishDocument.aspx\?Action=3[^""]*)"">M003").Groups(1).Value
        site.Open("Inventory/" & editLink)
        Assert.Equal("M003", site.Fields()("txtCode"))
        Assert.Equal({"M004 Milk 1.00 litre"}, site.Lines())
        site.PostBack("btnSaveMaterial", "txtAmount=3", "ddlUnit=4")
        Assert.Equal({"M003 Egg 3.00 tray", "M004 Milk 1.00 litre"}, site.Lines())

        site.Open("Inventory/" & editLink)
        ' Cancel with a changed amount must leave the stored line as it was saved and return to
        ' Action=2.
        site.PostBack("btnCancelMaterial", "txtAmount=9")
        Assert.Contains("Action=2&", site.Url.Query)
        Assert.Equal({"M003 Egg 3.00 tray", "M004 Milk 1.00 litre"}, site.Lines())
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheTickedLinesOnly()
        Dim site As Site = WithLines("M001", "M002", "M003")
        ' The chk values are the line ids in table order, so ticking the first and third lines
        ' must leave only M002.
        Dim ids = Text.RegularExpressions.Regex.Matches(site.Page, "name=""chk"" value=""(\d+)""").Select(Function(m) m.Groups(1).Value).ToList()
        site.PostBack("btnDelete", "chk=" & ids(0), "chk=" & ids(2))
        Assert.Equal({"M002 Sugar 1.00 kg"}, site.Lines())
    End Sub

    <Fact>
    Public Sub LinesOfAnApprovedDocumentStayAsTheyAre()
        Dim site As Site = WithLines("M001")
        site.PostBack("btnAppove")
        ' After approval the entry row is hidden, and a save posted anyway must be refused.
        Assert.Contains("display:none", site.Tag("trEdit"))
        site.PostBack("txtCode", "txtCode=M002")
        site.PostBack("btnSaveMaterial")
        Assert.Contains("working document", site.Text("msgResponse"))
        Assert.Equal({"M001 Flour 1.00 kg"}, site.Lines())
    End Sub

End Class
