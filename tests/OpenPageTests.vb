Imports Xunit

''' <summary>
''' Checks what the page shows when first opened: captions in the chosen language, today's date and
''' the inventories. It also checks that the staff's leftover New document is discarded, and that a
''' missing sign-in or a bad query sends the browser to the logout page.
''' </summary>
Public Class OpenPageTests

    <Fact>
    Public Sub OpensInEnglishWithTodayAndTheInventories()
        Dim site As Site = Site.SignIn(1, 1, 1)
        Assert.Equal("Prefinish Document", site.Text("lt"))
        Assert.Equal("Status:", site.Text("lb1"))
        Assert.Equal("Unit", site.Text("lh4"))
        Assert.Equal("Create Document", site.Text("btnCreateDocument"))
        Assert.True(site.Shown("btnCreateDocument"))
        Assert.True(site.Shown("btnSeachDocument"))
        Assert.False(site.Shown("btnSave"))
        Assert.Equal("-", site.Text("lbDocumentStatus"))
        ' The document date defaults to today, with the month compared by its invariant English
        ' name; the due year starts unset as --.
        Assert.Equal(Today.Day.ToString(), site.Fields()("RdoDocs_DdlDay"))
        Assert.Equal(Today.ToString("MMMM", Globalization.CultureInfo.InvariantCulture), site.Selected("RdoDocs_DdlMonth"))
        Assert.Equal(Today.Year.ToString(), site.Selected("RdoDocs_DdlYear"))
        Assert.Equal("--", site.Selected("RdoDues_DdlYear"))
        Assert.Equal("Head Office", site.Selected("ddlInv"))
        Assert.Contains(">Branch Siam</option>", site.Page)
    End Sub

    <Fact>
    Public Sub OpensInThai()
        Dim site As Site = Site.SignIn(1, 1, 2)
        Assert.Equal("เอกสารแปรรูปสินค้า", site.Text("lt"))
        Assert.Equal("สร้างเอกสาร", site.Text("btnCreateDocument"))
        Assert.Equal("สถานะ:", site.Text("lb1"))
        Assert.Equal("หน่วย", site.Text("lh4"))
        ' In Thai the year is shown in the Buddhist era, 543 above the Gregorian year, e.g. 2024
        ' shows as 2567.
        Assert.Equal((Today.Year + 543).ToString(), site.Selected("RdoDocs_DdlYear"))
        Assert.Matches("^[\u0E00-\u0E7F]+$", site.Selected("RdoDocs_DdlMonth"))
    End Sub

    <Fact>
    Public Sub DiscardsTheLeftoverNewDocumentOfThisStaff()
        Dim site As Site = Site.SignIn(1, 1, 1)
        site.PostBack("btnCreateDocument")
        Assert.Equal("New", site.Text("lbDocumentStatus"))
        Dim leftover As String = site.DocumentQuery()
        ' Reopening without Action discards this staff's New document, so the status is back to -
        ' and its old ids are no longer found.
        site.Open("Inventory/PrefinishDocument.aspx?LangID=1&StaffID=1" & Site.Query)
        Assert.Equal("-", site.Text("lbDocumentStatus"))
        site.Open("Inventory/PrefinishDocument.aspx?Action=2&" & leftover & "&LangID=1&StaffID=1" & Site.Query)
        Assert.Contains("was not found", site.Text("msgResponse"))
    End Sub

    ''' <summary>
    ''' The first row has a valid query but no sign-in; the others are signed in but have a
    ''' non-numeric LangID, no StaffID, or a non-numeric StaffRoleID.
    ''' </summary>
    <Theory>
    <InlineData(False, "LangID=1&StaffID=1&StaffRoleID=1")>
    <InlineData(True, "LangID=x&StaffID=1&StaffRoleID=1")>
    <InlineData(True, "LangID=1&StaffRoleID=1")>
    <InlineData(True, "LangID=1&StaffID=1&StaffRoleID=a")>
    Public Sub SendsToLogoutWhenNotSignedInOrAQueryValueIsNotNumeric(signedIn As Boolean, query As String)
        Dim site As Site = If(signedIn, Site.SignIn(1, 1, 1), New Site)
        Dim response = site.Open("Inventory/PrefinishDocument.aspx?" & query & "&InvenID=1")
        ' The path is read from the request after redirects were followed, so it shows where the
        ' page finally sent the browser.
        Assert.Equal("/logout.aspx", response.RequestMessage.RequestUri.AbsolutePath)
    End Sub

End Class
