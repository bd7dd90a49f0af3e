Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports POSMySQL
Imports ClsWebInventory.Documents
Imports POSInventoryPOROModule
Imports System.Text
Imports System.Globalization
Imports System.Web.Security
Imports System.Xml

Partial Class Inventory_PrefinishDocument
    Inherits System.Web.UI.Page
#Region "Define Variable"
    ''' <summary>
    ''' Opened in Page_Load and closed in Page_Unload, this connection is shared with objDB by every
    ''' data call this page makes during one request.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim objCnn As New MySqlConnection
    ''' <summary>
    ''' docData is the single document for this request. Page_Load replaces it with a new empty
    ''' instance, then LoadNewDocument, CheckDocument or CreateNewDocument fill it, and
    ''' DisableButton and ShowReport read it. Callers pass this same field to the methods that take
    ''' a docData parameter.
    ''' </summary>
    Dim docData As POSInventoryPOROModule.PrefinishDocument_Data
    Dim xUtilsFunc As New POSMySQL.POSControl.UtilityFunction
    Dim formatObject As New POSMySQL.POSControl.FormatClass
    ''' <summary>
    ''' A decimal zero, used to write "0" in the material quantity format when a code matches no
    ''' material.
    ''' </summary>
    Dim Zero As Decimal = 0
    ''' <summary>
    ''' Built in Page_Load from the staff, inventory and language IDs. It performs the document
    ''' operations and supplies the StaffCan flags that DisableButton checks.
    ''' </summary>
    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule

    ''' <summary>
    ''' Page_Load replaces this with en-US on each request, so every quantity string gets the same
    ''' separators whatever the server culture is.
    ''' </summary>
    Dim InvC As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' Taken from the InvenID query value. An inventory ID of 1 gives headHQOrBranch 0, and any
    ''' other value gives 1.
    ''' </summary>
    Dim InvId As Integer = 1
    Private toInvID As Integer = 0

    ''' <summary>
    ''' These three defaults are overwritten from the query string in Page_Load. If a value is
    ''' missing or not numeric, the request is sent to logout before the page uses it.
    ''' </summary>
    Dim langID As Integer = 2
    Dim staffID As Integer = 2
    Dim staffRoleID As Integer = 2
    ''' <summary>
    ''' SetLanguage reloads this list for each caption group, so afterwards it holds only the last
    ''' group it read.
    ''' </summary>
    Private ListLangData As New List(Of pRoMiSeLanguage.Language_Data)
    ''' <summary>
    ''' This suffix is added to every redirect and popup URL. It carries LangID, StaffID,
    ''' StaffRoleID and InvenID forward, so the next request passes the checks in Page_Load.
    ''' </summary>
    Private pms_url As String = ""
    ''' <summary>
    ''' DisableButton puts these texts into the confirm() dialogs. SetLanguage must run first, or
    ''' the dialogs show empty text.
    ''' </summary>
    Private msgSave As String = ""
    Private msgApprove As String = ""
    Private msgCancel As String = ""
    Private msgDelete As String = ""

    Private msgCheckMaterial As String = ""
    ''' <summary>
    ''' Document type 12 is the value passed to ClearCurrentStaffAccessDocument, ListInventoryName,
    ''' ListInventoryViewForSelectInventory and SearchWorkingDocumentForThisStaff.
    ''' </summary>
    Dim DocumentTypeID As Integer = 12
    ''' <summary>
    ''' Sent on through pms_url. Page_Load also compares it with 1002 to choose the caption.
    ''' </summary>
    Dim RequestDocumentTypeID As Integer = 17

    Dim headHQOrBranch As Integer = 0
    ''' <summary>
    ''' When this is False, Page_Load stops before loading any document, and
    ''' btnSearchMaterial_ServerClick opens no popup.
    ''' </summary>
    Dim checkConHQ As Boolean = True

    Private IPServer As String = ""
    Private DBName As String = ""

    ' define the focusControls
    Public Enum FocusControl
        ''' <summary>
        ''' Tells ShowReport and SetMaterialInControl which entry control should take focus next.
        ''' Initail marks a plain render: on a selMaterial request, ShowReport treats it as "no line
        ''' is being edited".
        ''' </summary>
        Initail = -1
        Code = 0
        Amount = 1
        Price = 2
        Unit = 3
        Discount = 4
        isDiscount = 5
        VAT = 6
    End Enum

    ''' <summary>
    ''' Read again from the property data on every request by GetPropertyValue.
    ''' </summary>
    Private ReceiveSetting As New ClsWebInventory.PropertyValue_Data

    
#End Region

#Region "Main Program"
    ''' <summary>
    ''' Runs on every request, first-time GET and postback alike. It rebuilds the per-request state
    ''' from the query string: the connection, the language, the staff, the inventory, docData and
    ''' objInv. Only on the first GET does it fill the lists and choose, by Action, how docData gets
    ''' loaded. The button handlers below depend on this having already run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' An unauthenticated user never reaches the data code and is redirected straight to
        ' logout.
        If User.Identity.IsAuthenticated = True Then
            Call ClickOnceButton(Page, btnSaveMaterial)
            ' The connection must exist before anything below, because every lookup and the objInv
            ' constructor use objCnn.
            objCnn = objDB.EstablishConnection()

            ' Response.Redirect with one argument ends the response. A bad LangID, StaffID or
            ' StaffRoleID therefore stops the request here, and the later lines never run with the
            ' default of 2.
            If Not Request.QueryString("LangID") Is Nothing And IsNumeric(Request.QueryString("LangID")) Then
                langID = Request.QueryString("LangID")
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Not Request.QueryString("StaffID") Is Nothing And IsNumeric(Request.QueryString("StaffID")) Then
                staffID = Request.QueryString("StaffID")
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Not Request.QueryString("StaffRoleID") Is Nothing And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = Request.QueryString("StaffRoleID")
            Else
                Response.Redirect("../logout.aspx")
            End If

            ' InvenID is copied raw from the query string. The other IDs are put in after the
            ' checks above.
            Me.pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&DocumentTypeID=" & DocumentTypeID & "&RequestDocumentTypeID=" & RequestDocumentTypeID & "&InvenID=" & Request.QueryString("InvenID")

            Dim reVal As String = ""
            Dim listInv As New List(Of ClsWebInventory.Shop_Data)
            Call ClsWebInventory.Shops.ClearCurrentStaffAccessDocument(objDB, objCnn, 0, DocumentTypeID)
            Call ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, listInv, reVal)
            ' InvenID goes through VB's implicit conversion here, so it must be numeric or the
            ' request fails.
            Me.InvId = Request.QueryString("InvenID")

            If (Request.QueryString("InvenID") = 1) Then
                headHQOrBranch = 0
            Else
                headHQOrBranch = 1
            End If

            ' Loaded on every request, including postbacks.
            ReceiveSetting = ClsWebInventory.Shops.GetPropertyValue(objDB, objCnn)

            Me.pms_url = Me.pms_url & "&headHQOrBranch=" & headHQOrBranch

            ' docData starts empty on each request, so all document state comes back from the
            ' database through the loaders called below or in the click handlers.
            docData = New POSInventoryPOROModule.PrefinishDocument_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
            Call SetLanguage()
            ' Sets formatObject.MaterialQtyFormat, which every quantity string on the page uses.
            Call xUtilsFunc.FormatParam(formatObject, langID, objCnn)

            InvC = New System.Globalization.CultureInfo("en-US")

            ' The lists are filled only on the first GET. On postbacks they keep their view-state
            ' items and selections, which the click handlers then read.
            If Not Page.IsPostBack Then
                Call ShowYear(0)
                ' Setting SelectedValue throws if no item has that value. The year list from
                ' DropDownListDate must therefore include the current year.
                RdoDocs_DdlYear.SelectedValue = Now.Year
                Call ShowDueYear()
                ' -1 stands for "no due date". The due lists must contain a -1 item, and
                ' btnSave_ServerClick leaves DueDate unset when any of them is still -1.
                RdoDues_DdlYear.SelectedValue = -1

                Call ShowMonth(0)
                RdoDocs_DdlMonth.SelectedValue = Now.Month
                Call ShowDueMonth()
                RdoDues_DdlMonth.SelectedValue = -1

                Call ShowDay(0)
                RdoDocs_DdlDay.SelectedValue = Now.Day
                Call ShowDueDay()
                RdoDues_DdlDay.SelectedValue = -1

                If (InvId = 1) Then
                    Call ShopInfo(0)
                Else
                    Call ShopInfo(InvId)
                End If

                ' ShopInfo has just refilled ddlInv, so InvId is selected again. The value must be
                ' among the listed inventories.
                ddlInv.SelectedValue = InvId


                ' For Action 2 the destination list is built from DocumentShopID. In every other
                ' case it is built from InvId.
                If Not (Request.QueryString("Action") Is Nothing) Then
                    If (Request.QueryString("Action") = 2) Then
                        Call ToShopInfo(0, Request.QueryString("DocumentShopID"))
                    Else
                        Call ToShopInfo(0, InvId)
                    End If
                Else
                    Call ToShopInfo(0, InvId)
                End If

                If checkConHQ = False Then Exit Sub

                ' Action 1 follows a create, 2 shows a document and adds lines, 3 edits one line
                ' (only when ModeEdit is present), and 4 creates from a template. A non-numeric
                ' Action loads nothing.
                If Not Request.QueryString("Action") Is Nothing Then
                    If IsNumeric(Request.QueryString("Action")) Then
                        If (Request.QueryString("Action") = 1) Then

                            ' A DocumentID of 0, for example after a failed create, skips the load
                            ' and falls back to the staff's working document.
                            If (Request.QueryString("DocumentID") > 0) Then

                                Dim isResult As Boolean = LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), reVal)
                                If isResult = True Then
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                Else
                                    ' On failure, CheckDocument replaces docData with the staff's
                                    ' working document. DisableButton and ShowReport then make the
                                    ' buttons and grid match that document's status.
                                    Call CheckDocument(staffID, reVal, False, docData)
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                End If
                            Else
                                Call CheckDocument(staffID, reVal, False, docData)
                                Call DisableButton(docData)
                                Call ShowReport(docData, FocusControl.Initail)
                            End If

                        ElseIf (Request.QueryString("Action") = 2) Then
                            Dim isResult As Boolean = LoadNewDocument(Request.QueryString("DocumentShopID"), _
                                                           Request.QueryString("DocumentID"), _
                                                           Request.QueryString("OldDocumentShopID"), _
                                                           Request.QueryString("OldDocumentID"), _
                                                           reVal)
                            If (isResult = True) Then
                                Call DisableButton(docData)
                                Call ShowReport(docData, FocusControl.Initail)
                                ' In ModeEdit, ShowReport has already filled the entry row for the
                                ' chosen line. Only a plain view moves focus to the code box so a
                                ' new line can be typed.
                                If Not Request.QueryString("ModeEdit") Is Nothing Then

                                Else
                                    Me.txtCode.Focus()
                                End If
                            Else
                                Me.msgResponse.Text = reVal
                                Call CheckDocument(staffID, reVal, False, docData)
                                Call DisableButton(docData)
                                Call ShowReport(docData, FocusControl.Initail)
                            End If

                        ElseIf (Request.QueryString("Action") = 3) Then
                            ' Action 3 without ModeEdit skips the document load, so the grid is
                            ' not filled.
                            If Not (Request.QueryString("ModeEdit") Is Nothing) Then
                                Dim isResult As Boolean = LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), 0, 0, reVal)
                                If (isResult = True) Then
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                Else
                                    Me.msgResponse.Text = reVal
                                    Call CheckDocument(staffID, reVal, False, docData)
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                End If
                            End If
                        ElseIf (Request.QueryString("Action") = 4) Then
                            ' Once the template copy succeeds, the hidden fields hold the new IDs
                            ' and the browser is redirected to Action=2. Refreshing that page then
                            ' does not create another copy.
                            Dim isResult As Boolean = CreateNewDocument(Request.QueryString("DocumentID"), Request.QueryString("DocumentShopID"), Request.QueryString("DocumentStatus"), Request.QueryString("RefDocumentShopID"), reVal)
                            If (isResult = True) Then
                                Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
                            Else
                                Me.msgResponse.Text = reVal
                                Call CheckDocument(staffID, reVal, False, docData)
                                Call DisableButton(docData)
                                Call ShowReport(docData, FocusControl.Initail)
                            End If

                        End If

                    End If
                Else
                    Call CheckDocument(staffID, reVal, False, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)
                End If
            End If

            ' Replaces the caption chosen in SetLanguage when the request type is 1002.
            If RequestDocumentTypeID = 1002 Then
                Me.lt.Text = "Prefinish Document"
            End If
        Else
            Response.Redirect("../logout.aspx")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Reads captions from Resources\Language02.xml in groups 1, 2, 3 and 5 under id 10004. Each
    ''' control takes a fixed index within its group. Any failure, such as a shorter list, leaves
    ''' the method silently: controls set before that point keep their text, and those after it,
    ''' including the confirm texts, keep their defaults.
    ''' </summary>
    Public Sub SetLanguage()
        Try
            Dim fileName As String = "Language02.xml"
            Dim sFilePath As String = Request.PhysicalApplicationPath
            sFilePath &= "\Resources\"
            sFilePath &= fileName
            ' first menu
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10004, 1, -1, langID, sFilePath)
            Me.btnCreateDocument.InnerText = ListLangData(0).Lang
            Me.btnSeachDocument.InnerText = ListLangData(1).Lang
            Me.btnSave.InnerText = ListLangData(2).Lang
            Me.btnAppove.InnerText = ListLangData(3).Lang
            Me.btnCancelDocment.InnerText = ListLangData(4).Lang
            Me.btnPrint.InnerText = ListLangData(5).Lang
            Me.btnSaveMaterial.InnerText = ListLangData(6).Lang
            Me.btnCancelMaterial.InnerText = ListLangData(7).Lang
            Me.btnDelete.InnerText = ListLangData(8).Lang
            ' Two captions are not in the XML; their text is chosen by comparing langID with 2.
            If langID = 2 Then
                Me.btnCreateDocumentfromTemplate.InnerText = "แสดงวัตถุดิบที่ใช้ไป"
            Else
                Me.btnCreateDocumentfromTemplate.InnerText = "Summary Materail"
            End If


            'Period
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10004, 2, -1, langID, sFilePath)
            lb1.Text = ListLangData(0).Lang
            lb2.Text = ListLangData(1).Lang
            lb3.Text = ListLangData(2).Lang
            lb4.Text = ListLangData(3).Lang
            lb5.Text = ListLangData(4).Lang
            lb6.Text = ListLangData(5).Lang
            lb7.Text = ListLangData(6).Lang
            lb8.Text = ListLangData(7).Lang
            'Period
            If langID = 2 Then
                lt.Text = "เอกสารแปรรูปสินค้า"
            Else
                lt.Text = "Prefinish Document"
            End If
            'header
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10004, 3, -1, langID, sFilePath)
            Me.lh1.Text = ListLangData(0).Lang
            Me.lh2.Text = ListLangData(1).Lang
            Me.lh3.Text = ListLangData(2).Lang
            Me.lh4.Text = ListLangData(3).Lang


            'pop up
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10004, 5, -1, langID, sFilePath)
            msgSave = ListLangData(0).Lang
            msgApprove = ListLangData(1).Lang
            msgCancel = ListLangData(2).Lang
            msgDelete = ListLangData(3).Lang
            ' This takes index 5 of group 5; index 4 is not read.
            msgCheckMaterial = ListLangData(5).Lang

        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Renders docData into the form. It sets the status label, the date lists, the reference and
    ''' note fields and the button visibility. It builds the line grid as HTML text split around the
    ''' entry row. When a line is being edited, it also fills the entry row with that line's
    ''' material, quantity and unit. actionBy chooses what gets focus afterwards.
    ''' </summary>
    Public Sub ShowReport(ByVal objDocData As POSInventoryPOROModule.PrefinishDocument_Data, ByVal actionBy As FocusControl)
        Dim No As Integer = 0
        Dim editOrAdd As Integer = 0
        Dim editDocDetailID As Integer = 0
        Dim styleRow As String = ""
        Dim isFindEditMode As Boolean = False
        Dim reVal As String = ""
        Dim searchMaterialCode As String = ""
        Dim unitID As Integer = 0
        Dim itemPrice As Decimal = 0

        ' Status -1 shows "-". Any other status is looked up in the Status list for langID, and if
        ' nothing matches, the label keeps its previous text.
        If (objDocData.PrefinishDocument.DocumentStatus = -1) Then
            Me.lbDocumentStatus.Text = "-"
        Else

            Dim listStatus As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(langID)
            If (listStatus.Count > 0) Then
                Dim i1 As Integer

                For i1 = 0 To listStatus.Count - 1
                    If (listStatus(i1).Value = objDocData.PrefinishDocument.DocumentStatus) Then
                        Me.lbDocumentStatus.Text = listStatus(i1).Text
                        Exit For
                    End If
                Next
            End If

        End If

        ' For a stored document (status above 0), each date list is cut down to the document's own
        ' year, month or day, so the date cannot be changed in the form. Example: a document dated
        ' in month 4 leaves one month item, value 4.
        If objDocData.PrefinishDocument.DocumentStatus > 0 Then
            Call ShopInfo(objDocData.PrefinishDocument.DocumentShopID)
            Call ShowYear(objDocData.PrefinishDocument.DocumentDate.Year)
            Call ShowMonth(objDocData.PrefinishDocument.DocumentDate.Month)
            Call ShowDay(objDocData.PrefinishDocument.DocumentDate.Day)
            ' SelectedValue is set only when both inventory lists have items. Even then, the
            ' document's inventory ID must be one of the ddlInv values.
            If ((Me.ddlInv.Items.Count > 0) And (Me.ddlToInv.Items.Count > 0)) Then Me.ddlInv.SelectedValue = objDocData.PrefinishDocument.DocumentInventoryID
        Else
            If ((Me.ddlInv.Items.Count > 0) And (Me.ddlToInv.Items.Count > 0)) Then Me.ddlInv.SelectedValue = objDocData.PrefinishDocument.DocumentInventoryID
        End If

        Me.lbDocumentName.Text = objDocData.PrefinishDocument.DocumentTypeName
        Me.lbDocumentNumber.Text = objDocData.PrefinishDocument.DocumentNumber

        ' An unset DocumentDate equals DateTime.MinValue, which is shown as today's date.
        If objDocData.PrefinishDocument.DocumentDate = Nothing Then
            RdoDocs_DdlDay.SelectedValue = Now.Day
            RdoDocs_DdlMonth.SelectedValue = Now.Month
            RdoDocs_DdlYear.SelectedValue = Now.Year
        Else
            RdoDocs_DdlDay.SelectedValue = objDocData.PrefinishDocument.DocumentDate.Day
            RdoDocs_DdlMonth.SelectedValue = objDocData.PrefinishDocument.DocumentDate.Month
            RdoDocs_DdlYear.SelectedValue = objDocData.PrefinishDocument.DocumentDate.Year
        End If
        Me.txtInvoice.Text = objDocData.PrefinishDocument.DocumentRefNumber
        Me.txtNote.Text = objDocData.PrefinishDocument.DocumentNote

        ' An unset DueDate is shown as -1 in all three parts. This matches btnSave_ServerClick,
        ' which leaves DueDate at MinValue when any part is -1.
        If objDocData.PrefinishDocument.DueDate = Nothing Then
            RdoDues_DdlDay.SelectedValue = -1
            RdoDues_DdlMonth.SelectedValue = -1
            RdoDues_DdlYear.SelectedValue = -1
        Else
            RdoDues_DdlDay.SelectedValue = objDocData.PrefinishDocument.DueDate.Day
            RdoDues_DdlMonth.SelectedValue = objDocData.PrefinishDocument.DueDate.Month
            RdoDues_DdlYear.SelectedValue = objDocData.PrefinishDocument.DueDate.Year
        End If

        ' When editing a line (Action 3), Cancel replaces Delete, so the user leaves the edit
        ' rather than deleting lines. Other actions show Delete.
        If Not Request.QueryString("Action") Is Nothing Then

            If (Request.QueryString("Action") = 2) Then
                Me.btnSaveMaterial.Visible = True
                Me.btnDelete.Visible = True
                Me.btnCancelMaterial.Visible = False
            ElseIf (Request.QueryString("Action") = 3) Then
                Me.btnSaveMaterial.Visible = True
                Me.btnDelete.Visible = False
                Me.btnCancelMaterial.Visible = True
            Else
                Me.btnSaveMaterial.Visible = True
                Me.btnDelete.Visible = True
                Me.btnCancelMaterial.Visible = False
            End If

        End If

        ' Each row checkbox below uses class chks_12, name chk and the line's DocDetailID as its
        ' value. btnDelete_ServerClick reads the ticked values from the posted chk field.
        Me.chk.InnerHtml = " <input type=""checkbox"" id=""chks_11"" type=""checkbox"" class=""chks_11"">"
        
        ' get value for report display
        Dim showDataTr1 As New StringBuilder
        Dim showDataTr2 As New StringBuilder
        Dim showDataFooter As New StringBuilder

        ' With no lines there is nothing to delete, so the Delete button is disabled.
        If objDocData.PrefinishDocument.DocDetailList.Count > 0 Then
            Me.btnDelete.Disabled = False
        Else
            Me.btnDelete.Disabled = True
        End If

        ' Chooses which line, if any, is in edit mode. A selMaterial request with Initail gives
        ' -1, which no line matches. Otherwise ModeEdit supplies DocDetailID. Example: ModeEdit
        ' with DocDetailID 7 puts the line whose DocDetailID is 7 into the entry row.
        If objDocData.PrefinishDocument.DocDetailList.Count > 0 Then
            If Not Request.QueryString("selMaterial") Is Nothing Then

                Select Case actionBy
                    Case FocusControl.Initail
                        editDocDetailID = -1
                    Case Else
                        If Not Request.QueryString("ModeEdit") Is Nothing Then editDocDetailID = Request.QueryString("DocDetailID")
                End Select

            ElseIf Not Request.QueryString("ModeEdit") Is Nothing Then
                editDocDetailID = Request.QueryString("DocDetailID")
            End If

            Dim i2 As Integer
            For i2 = 0 To objDocData.PrefinishDocument.DocDetailList.Count - 1
                If editDocDetailID = objDocData.PrefinishDocument.DocDetailList(i2).DocDetailID Then
                    isFindEditMode = True
                    searchMaterialCode = (objDocData.PrefinishDocument.DocDetailList(i2).MaterialCode)
                    unitID = objDocData.PrefinishDocument.DocDetailList(i2).UnitID
                    itemPrice = objDocData.PrefinishDocument.DocDetailList(i2).Amount
                    editOrAdd = -1
                    ' The list position is saved so that btnSaveMaterial_ServerClick can pass it
                    ' to UpdateMaterialInDocDetial.
                    hdfIndexList.Value = i2

                Else
                    ' No switches between row1 and row0 for each rendered row. It is shared by
                    ' both halves, so the shading stays alternating across the entry row.
                    If (editOrAdd > -1) Then ' lines above the one being edited
                        If No = 0 Then
                            showDataTr1.Append("<tr class=""row1""" & styleRow & ">")
                            No = 1
                        Else
                            showDataTr1.Append("<tr class=""row0""" & styleRow & ">")
                            No = 0
                        End If


                        ' The shown number is the list position plus 1. In edit mode the numbering
                        ' therefore skips the line shown in the entry row, for example 1, 2, 4, 5.
                        showDataTr1.Append("<td style=""text-align:center;"">" & i2 + 1 & "</td>")
                        showDataTr1.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i2 & """ class=""chks_12"" name=""chk"" value=""" & objDocData.PrefinishDocument.DocDetailList(i2).DocDetailID & """></td>")
                        ' Only status 1 gets a link. It reopens this page with Action=3,
                        ' ModeEdit=1 and the line's DocDetailID, and Page_Load then loads the
                        ' document for editing that line.
                        If objDocData.PrefinishDocument.DocumentStatus = 1 Then   ' edit document
                            showDataTr1.Append("<td style=""text-align:left;""><a href=""PrefinishDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & _
                                               objDocData.PrefinishDocument.DocDetailList(i2).DocDetailID & _
                                               "&DocumentID=" & Me.hdfDocumentID.Value & _
                                               "&DocumentShopID=" & Me.hdfDocumentShopID.Value & Me.pms_url & _
                                               """>" & Server.HtmlEncode(objDocData.PrefinishDocument.DocDetailList(i2).MaterialCode) & "</a></td>")
                        Else
                            showDataTr1.Append("<td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.PrefinishDocument.DocDetailList(i2).MaterialCode) & "</td>")
                        End If
                        showDataTr1.Append(" <td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.PrefinishDocument.DocDetailList(i2).MaterialName) & "</td>")
                        ' Quantities use MaterialQtyFormat with InvC. Code, name and unit text are
                        ' HTML-encoded before they go into the markup.
                        showDataTr1.Append("<td style=""text-align:center;"">" & objDocData.PrefinishDocument.DocDetailList(i2).Amount.ToString(Me.formatObject.MaterialQtyFormat, Me.InvC) & "</td>")
                        showDataTr1.Append("<td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.PrefinishDocument.DocDetailList(i2).UnitName) & "</td>")
                        showDataTr1.Append("<td></td>")
                        showDataTr1.Append("</tr>")
                    Else ' lines below the one being edited
                        If No = 0 Then
                            showDataTr2.Append("<tr class=""row1""" & styleRow & ">")
                            No = 1
                        Else
                            showDataTr2.Append("<tr class=""row0""" & styleRow & ">")
                            No = 0
                        End If

                        ' The markup is the same as for the lines above; only the target builder
                        ' differs.
                        showDataTr2.Append("<td style=""text-align:center;"">" & i2 + 1 & "</td>")
                        showDataTr2.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i2 & """ class=""chks_12"" name=""chk"" value=""" & objDocData.PrefinishDocument.DocDetailList(i2).DocDetailID & """></td>")
                        If objDocData.PrefinishDocument.DocumentStatus = 1 Then   ' edit document
                            showDataTr2.Append("<td style=""text-align:left;""><a href=""PrefinishDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & _
                                               objDocData.PrefinishDocument.DocDetailList(i2).DocDetailID & _
                                               "&DocumentID=" & Me.hdfDocumentID.Value & _
                                               "&DocumentShopID=" & Me.hdfDocumentShopID.Value & Me.pms_url & _
                                               """>" & Server.HtmlEncode(objDocData.PrefinishDocument.DocDetailList(i2).MaterialCode) & "</a></td>")
                        Else
                            showDataTr2.Append("<td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.PrefinishDocument.DocDetailList(i2).MaterialCode) & "</td>")
                        End If
                        showDataTr2.Append(" <td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.PrefinishDocument.DocDetailList(i2).MaterialName) & "</td>")
                        showDataTr2.Append("<td style=""text-align:center;"">" & objDocData.PrefinishDocument.DocDetailList(i2).Amount.ToString(Me.formatObject.MaterialQtyFormat, Me.InvC) & "</td>")
                        showDataTr2.Append("<td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.PrefinishDocument.DocDetailList(i2).UnitName) & "</td>")
                        showDataTr2.Append("<td></td>")
                        showDataTr2.Append("</tr>")
                    End If
                End If
            Next
        End If

        showDataFooter.Append("<tfoot>")
        showDataFooter.Append("<tr style=""height:25px;"">")
        showDataFooter.Append("<td colspan=""7"">")
        showDataFooter.Append("<div class=""pagination"">")

        ' Each audit name appears only when its staff ID is above 0. StaffInfo returns an empty
        ' string when the lookup fails.
        If objDocData.PrefinishDocument.InsertStaffID > 0 Then
            showDataFooter.Append("<span style=""font-weight : bold;"">Created by: </span><span>" & StaffInfo(objDocData.PrefinishDocument.InsertStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If objDocData.PrefinishDocument.UpdateStaffID > 0 Then
            showDataFooter.Append("<span style=""font-weight : bold;"">Updated by: </span><span>" & StaffInfo(objDocData.PrefinishDocument.UpdateStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If objDocData.PrefinishDocument.ApproveDocStaffID > 0 Then
            showDataFooter.Append("<span style=""font-weight : bold;"">Approve by: </span><span>" & StaffInfo(objDocData.PrefinishDocument.ApproveDocStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If (objDocData.PrefinishDocument.CancelStaffID > 0) Then
            showDataFooter.Append("<span style=""font-weight : bold;"">Cancel by: </span><span>" & StaffInfo(objDocData.PrefinishDocument.CancelStaffID) & "</span> &nbsp;&nbsp;")
        End If

        showDataFooter.Append("</div>")
        showDataFooter.Append("</td>")
        showDataFooter.Append("</tr>")
        showDataFooter.Append("</tfoot>")


        ' The entry row is hidden unless the document is at status 1, the same status that gets
        ' edit links.
        If objDocData.PrefinishDocument.DocumentStatus <> 1 Then
            trEdit.Style.Add("display", "none")
        End If

        ' These Literal-style texts are replaced whole, so the grid always reflects the docData
        ' just loaded.
        Me.tr1.Text = showDataTr1.ToString ' lines above the entry row
        Me.tr2.Text = showDataTr2.ToString ' lines below the entry row
        Me.ft.Text = showDataFooter.ToString

        ' In edit mode the line's code is looked up again to get the material name and ID. If the
        ' code no longer finds a material, the entry row is left as it was and no unit list is
        ' built.
        If isFindEditMode = True Then
            ' get value for report display
            Dim listMaterialInfo As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, searchMaterialCode, reVal)

            If listMaterialInfo.Count > 0 Then
                Me.btnSaveMaterial.Disabled = False
                Me.txtCode.Text = searchMaterialCode
                ' itemPrice holds the line's Amount, so the quantity box shows the stored
                ' quantity.
                Me.txtAmount.Text = itemPrice.ToString(Me.formatObject.MaterialQtyFormat, Me.InvC)
                Me.lbMaterialName.Text = Server.HtmlEncode(listMaterialInfo(0).MaterialName)
                Me.lbMaterialName.ForeColor = System.Drawing.Color.Black
                ' fill the unit list
                Call UnitName(docData, FocusControl.Price, editDocDetailID, listMaterialInfo(0).MaterialID, unitID, Request.QueryString("DocumentShopID"))
            End If

            ' After a quantity change focus goes to the unit list. After a unit change it goes to
            ' the save button, for Action 2 or 3.
            Select Case actionBy
                Case FocusControl.Amount
                    Me.ddlUnit.Focus()
                Case FocusControl.Unit
                    If Not Request.QueryString("Action") Is Nothing Then
                        If Request.QueryString("Action") = 2 Then
                            Me.btnSaveMaterial.Focus()
                        ElseIf Request.QueryString("Action") = 3 Then
                            Me.btnSaveMaterial.Focus()
                        End If
                    End If
            End Select

        Else

            ' On a first render with selMaterial, the entry row is filled from the MaterialCode
            ' query value, with AddAmount as the starting quantity and the default unit selected
            ' (selUnitID -1).
            If Not Request.QueryString("selMaterial") Is Nothing And actionBy = FocusControl.Initail Then
                Dim listMaterialInfo As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, Request.QueryString("MaterialCode"), reVal)
                If listMaterialInfo.Count > 0 Then
                    Me.btnSaveMaterial.Disabled = False
                    Me.txtCode.Text = Request.QueryString("MaterialCode")
                    Me.lbMaterialName.Text = Server.HtmlEncode(listMaterialInfo(0).MaterialName)
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Black
                    Me.txtAmount.Text = listMaterialInfo(0).AddAmount.ToString(Me.formatObject.MaterialQtyFormat, Me.InvC)
                    ' fill the unit list
                    Call UnitName(docData, FocusControl.Code, editDocDetailID, listMaterialInfo(0).MaterialID, -1, Request.QueryString("DocumentShopID"))
                    If IsNumeric(Me.txtAmount.Text) Then
                        itemPrice = Me.txtAmount.Text
                    End If
                Else
                    ' An unknown code disables saving, shows "No Data" in red, resets the quantity
                    ' to 0 and builds a unit list with no material, which gives the "--" item.
                    Me.btnSaveMaterial.Disabled = True
                    Me.lbMaterialName.Text = "No Data"
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Red
                    Me.txtAmount.Text = Zero.ToString(Me.formatObject.MaterialQtyFormat, Me.InvC)
                    Me.txtCode.Focus()
                    ' fill the unit list
                    Call UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                End If

            Else
                Select Case actionBy
                    Case FocusControl.Amount
                        Me.ddlUnit.Focus()
                    Case FocusControl.Unit
                        If Not Request.QueryString("Action") Is Nothing Then
                            If Request.QueryString("Action") = 2 Then
                                Me.btnSaveMaterial.Focus()
                            ElseIf Request.QueryString("Action") = 3 Then
                                Me.btnSaveMaterial.Focus()
                            End If
                        End If
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' With 0, the list holds every year that DropDownListDate supplies. Otherwise it holds only
    ''' the matching year, or no items if that year is not supplied, and setting SelectedValue
    ''' afterwards would then throw.
    ''' </summary>
    Public Sub ShowYear(ByVal selYear As Integer)
        Me.RdoDocs_DdlYear.Items.Clear()
        Dim dicYear As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Year(langID, 3)
        If dicYear.Count > 0 Then
            Dim myListItem As ListItem
            Dim i As Integer
            If selYear = 0 Then
                For i = 0 To dicYear.Count - 1
                    myListItem = New ListItem()
                    myListItem.Text = dicYear(i).Text
                    myListItem.Value = dicYear(i).Value
                    Me.RdoDocs_DdlYear.Items.Add(myListItem)
                Next
            Else
                For i = 0 To dicYear.Count - 1
                    If selYear = dicYear(i).Value Then
                        myListItem = New ListItem()
                        myListItem.Text = dicYear(i).Text
                        myListItem.Value = dicYear(i).Value
                        Me.RdoDocs_DdlYear.Items.Add(myListItem)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The due year list is always complete, because the due date stays selectable whatever the
    ''' document's status.
    ''' </summary>
    Public Sub ShowDueYear()
        Me.RdoDues_DdlYear.Items.Clear()
        Dim dicYear As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Year(langID, 3)
        If dicYear.Count > 0 Then
            Dim myListItem As ListItem
            Dim i As Integer
            For i = 0 To dicYear.Count - 1
                myListItem = New ListItem()
                myListItem.Text = dicYear(i).Text
                myListItem.Value = dicYear(i).Value
                Me.RdoDues_DdlYear.Items.Add(myListItem)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Works like ShowYear, but for months: 0 gives all months, and any other value gives just that
    ''' month.
    ''' </summary>
    Public Sub ShowMonth(ByVal selMonth As Integer)
        Me.RdoDocs_DdlMonth.Items.Clear()
        Dim dicMonth As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Month(langID)
        If dicMonth.Count > 0 Then
            Dim myListItem As ListItem
            Dim i As Integer
            If selMonth = 0 Then
                For i = 0 To dicMonth.Count - 1
                    myListItem = New ListItem()
                    myListItem.Text = dicMonth(i).Text
                    myListItem.Value = dicMonth(i).Value
                    Me.RdoDocs_DdlMonth.Items.Add(myListItem)
                Next
            Else
                For i = 0 To dicMonth.Count - 1
                    If (selMonth = dicMonth(i).Value) Then
                        myListItem = New ListItem()
                        myListItem.Text = dicMonth(i).Text
                        myListItem.Value = dicMonth(i).Value
                        Me.RdoDocs_DdlMonth.Items.Add(myListItem)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The due month list is always complete, for the same reason as ShowDueYear.
    ''' </summary>
    Public Sub ShowDueMonth()
        Me.RdoDues_DdlMonth.Items.Clear()
        Dim dicMonth As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Month(langID)
        If dicMonth.Count > 0 Then
            Dim myListItem As ListItem
            Dim i As Integer

            For i = 0 To dicMonth.Count - 1
                myListItem = New ListItem()
                myListItem.Text = dicMonth(i).Text
                myListItem.Value = dicMonth(i).Value
                Me.RdoDues_DdlMonth.Items.Add(myListItem)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Works like ShowYear, but for days: 0 gives every day, and any other value gives just that
    ''' day.
    ''' </summary>
    Public Sub ShowDay(ByVal selDay As Integer)
        Me.RdoDocs_DdlDay.Items.Clear()
        Dim dicDay As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Day(langID)
        If dicDay.Count > 0 Then
            Dim myListItem As ListItem
            Dim i As Integer
            If (selDay = 0) Then
                For i = 0 To dicDay.Count - 1
                    myListItem = New ListItem()
                    myListItem.Text = dicDay(i).Text
                    myListItem.Value = dicDay(i).Value
                    Me.RdoDocs_DdlDay.Items.Add(myListItem)
                Next
            Else
                For i = 0 To dicDay.Count - 1
                    If (selDay = dicDay(i).Value) Then
                        myListItem = New ListItem()
                        myListItem.Text = dicDay(i).Text
                        myListItem.Value = dicDay(i).Value
                        Me.RdoDocs_DdlDay.Items.Add(myListItem)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Besides the due days, this also refills ddlInv using listing type 39. Page_Load calls
    ''' ShopInfo after it on the first GET, so the ddlInv items that finally show are the ones
    ''' ShopInfo builds.
    ''' </summary>
    Public Sub ShowDueDay()
        Me.RdoDues_DdlDay.Items.Clear()
        Dim dicDay As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Day(langID)
        If dicDay.Count > 0 Then
            Dim myListItem As ListItem
            Dim i As Integer
            For i = 0 To dicDay.Count - 1
                myListItem = New ListItem()
                myListItem.Text = dicDay(i).Text
                myListItem.Value = dicDay(i).Value
                Me.RdoDues_DdlDay.Items.Add(myListItem)
            Next
        End If

        Dim listShop As New List(Of ClsWebInventory.Shop_Data)
        Dim listInventory As New List(Of POSInventoryPOROModule.ListInventory_Data)

        ' If listing type 39 returns nothing, ddlInv is built from GetInventoryView instead, with
        ' ProductLevelID as each value.
        objInv.ListInventoryName(staffRoleID, 39, listInventory, "")
        Dim j As Integer
        If (listInventory.Count > 0) Then
            Me.ddlInv.Items.Clear()
            If Me.ddlInv.Items.Count = 0 Then
                For j = 0 To listInventory.Count - 1
                    Me.ddlInv.Items.Insert(j, listInventory(j).InventoryName)
                    Me.ddlInv.Items(j).Value = listInventory(j).InventoryID
                Next
            End If

        Else

            listShop = ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, InvId, staffRoleID)
            Dim i As Integer
            Me.ddlInv.Items.Clear()
            If Me.ddlInv.Items.Count = 0 Then
                For i = 0 To listShop.Count - 1
                    Me.ddlInv.Items.Insert(i, listShop(i).ProductLevelName)
                    Me.ddlInv.Items(i).Value = listShop(i).ProductLevelID
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the source inventory list. It first tries the inventories objInv lists for this role
    ''' and document type. If there are none, it uses GetInventoryView for InvId. It always finishes
    ''' by selecting InvId, which must be among the values.
    ''' </summary>
    Public Sub ShopInfo(ByVal selShop As Integer)
        Dim listShop As New List(Of ClsWebInventory.Shop_Data)
        Dim listInventory As New List(Of POSInventoryPOROModule.ListInventory_Data)

        objInv.ListInventoryName(staffRoleID, DocumentTypeID, listInventory, "")
        Dim j As Integer
        If (listInventory.Count > 0) Then
            Me.ddlInv.Items.Clear()
            If Me.ddlInv.Items.Count = 0 Then
                For j = 0 To listInventory.Count - 1
                    Me.ddlInv.Items.Insert(j, listInventory(j).InventoryName)
                    Me.ddlInv.Items(j).Value = listInventory(j).InventoryID
                Next
            End If

        Else

            listShop = ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, InvId, staffRoleID)
            Dim i As Integer
            Me.ddlInv.Items.Clear()
            If Me.ddlInv.Items.Count = 0 Then
                For i = 0 To listShop.Count - 1
                    Me.ddlInv.Items.Insert(i, listShop(i).ProductLevelName)
                    Me.ddlInv.Items(i).Value = listShop(i).ProductLevelID
                Next
            End If
        End If
        If Me.ddlInv.Items.Count > 0 Then Me.ddlInv.SelectedValue = InvId
    End Sub

    ''' <summary>
    ''' Fills the destination list from the inventories available for fromInvID. If there are none,
    ''' it uses GetToInventoryView. No item is selected here.
    ''' </summary>
    Public Sub ToShopInfo(ByVal selShop As Integer, ByVal fromInvID As Integer)
        Dim listShop As New List(Of ClsWebInventory.Shop_Data)
        Dim listInventory As New List(Of POSInventoryPOROModule.ListInventory_Data)

        objInv.ListInventoryViewForSelectInventory(fromInvID, DocumentTypeID, listInventory, "")
        Dim j As Integer
        If (listInventory.Count > 0) Then
            Me.ddlToInv.Items.Clear()
            If Me.ddlToInv.Items.Count = 0 Then
                For j = 0 To listInventory.Count - 1
                    Me.ddlToInv.Items.Insert(j, listInventory(j).InventoryName)
                    Me.ddlToInv.Items(j).Value = listInventory(j).InventoryID
                Next
            End If

        Else

            listShop = ClsWebInventory.Shops.GetToInventoryView(objDB, objCnn, fromInvID, staffRoleID)
            Dim i As Integer
            Me.ddlToInv.Items.Clear()
            If Me.ddlToInv.Items.Count = 0 Then
                For i = 0 To listShop.Count - 1
                    Me.ddlToInv.Items.Insert(i, listShop(i).ProductLevelName)
                    Me.ddlToInv.Items(i).Value = listShop(i).ProductLevelID
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets which toolbar buttons are enabled or hidden for the document's status and the staff's
    ''' permissions. It also puts the confirm dialogs on the buttons. If the user cancels a dialog,
    ''' returning false stops the click before it posts back. Any status not named below leaves the
    ''' buttons as they are.
    ''' </summary>
    Public Sub DisableButton(ByVal docData As PrefinishDocument_Data)
        btnSave.Attributes("onclick") = "if (! confirm('" & msgSave & "')) return false;"
        btnAppove.Attributes("onclick") = "if (! confirm('" & msgApprove & "')) return false;"
        btnCancelDocment.Attributes("onclick") = "if (! confirm('" & msgCancel & "')) return false;"
        btnDelete.Attributes("onclick") = "if (! confirm('" & msgDelete & "')) return false;"

        Select Case docData.PrefinishDocument.DocumentStatus
            ' A status-0 document can only be saved or cancelled. Create, search, approve and
            ' print are disabled and hidden.
            Case 0
                Me.btnCreateDocument.Disabled = True
                Me.btnSeachDocument.Disabled = True
                Me.btnSave.Disabled = False
                Me.btnAppove.Disabled = True
                Me.btnCancelDocment.Disabled = False
                Me.btnPrint.Disabled = True
                Me.btnCreateDocument.Style.Add("display", "none")
                Me.btnSeachDocument.Style.Add("display", "none")
                Me.btnAppove.Style.Add("display", "none")
                Me.btnPrint.Style.Add("display", "none")

            ' With no document (-1), only create and search stay active. The header fields are
            ' locked, and ShopInfo resets ddlInv to InvId.
            Case -1
                ' check staff may create a document
                If objInv.StaffCanPODocument = True Then
                    Me.btnCreateDocument.Disabled = False
                Else
                    Me.btnCreateDocument.Disabled = True
                End If

                Me.btnSeachDocument.Disabled = False
                Me.btnSave.Disabled = True
                Me.btnAppove.Disabled = True
                Me.btnCancelDocment.Disabled = True
                Me.btnPrint.Disabled = True
                Call ShopInfo(InvId)
                Me.ddlInv.Enabled = False
                Me.ddlToInv.Enabled = False
                Me.RdoDocs_DdlDay.Enabled = False
                Me.RdoDocs_DdlMonth.Enabled = False
                Me.RdoDocs_DdlYear.Enabled = False
                Me.RdoDues_DdlDay.Enabled = False
                Me.RdoDues_DdlMonth.Enabled = False
                Me.RdoDues_DdlYear.Enabled = False
                Me.txtInvoice.ReadOnly = True
                Me.txtNote.ReadOnly = True
                Me.btnSave.Style.Add("display", "none")
                Me.btnAppove.Style.Add("display", "none")
                Me.btnCancelDocment.Style.Add("display", "none")
                Me.btnPrint.Style.Add("display", "none")

            ' Status 1 is the editable state. Approve and cancel depend on the staff's permission
            ' flags, print is shown, and the source inventory is fixed.
            Case 1
                Me.btnCreateDocument.Disabled = False
                Me.btnSeachDocument.Disabled = False
                Me.btnSave.Disabled = False

                If (objInv.StaffCanApproveDocument = True) Then
                    Me.btnAppove.Disabled = False
                Else
                    Me.btnAppove.Disabled = True
                End If

                If (objInv.StaffCanCancelDocument = True) Then
                    Me.btnCancelDocment.Disabled = False
                Else
                    Me.btnCancelDocment.Disabled = True
                End If

                Me.btnPrint.Disabled = False
                Me.btnPrint.Style.Add("display", "")
                Me.ddlInv.Enabled = False

            ' At statuses 2, 3, 4 and 99, save and approve are hidden. Cancel depends only on the
            ' permission flag, even though it was enabled just above.
            Case 2, 3, 4, 99

                Me.btnCreateDocument.Disabled = False
                Me.btnSeachDocument.Disabled = False
                Me.btnSave.Disabled = True
                Me.btnAppove.Disabled = True
                Me.btnCancelDocment.Disabled = False
                Me.btnPrint.Disabled = False
                Me.btnSave.Style.Add("display", "none")
                Me.btnAppove.Style.Add("display", "none")
                If (objInv.StaffCanCancelDocument = True) Then
                    Me.btnCancelDocment.Disabled = False
                Else
                    Me.btnCancelDocment.Disabled = True
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Fills ddlUnit with the units objInv returns for this material and document. It selects
    ''' selUnitID when that is not -1, and otherwise the unit marked IsDefault. It then records the
    ''' material, the chosen unit and the line in hidden fields for the next postback.
    ''' </summary>
    Public Sub UnitName(ByVal docData As PrefinishDocument_Data, ByVal actionby As FocusControl, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal selUnitID As Integer, ByVal ShopID As Integer)
        Dim listMaterialUnit As New List(Of POSInventoryPOROModule.MaterialUnitForDocDetail_Data)
        Me.ddlUnit.Items.Clear()
        Dim selectedUnitId As Integer = 0
        Dim defaultPrice As Decimal = 0
        listMaterialUnit = objInv.GetMaterialUnitNameForAddUpdateDocDetail(docData.PrefinishDocument, editDocDetailID, materialID, False, ShopID)
        ' get material unit name
        If (listMaterialUnit.Count > 0) Then
            Dim i As Integer
            Dim itemList As ListItem
            For i = 0 To listMaterialUnit.Count - 1

                itemList = New ListItem
                itemList.Text = listMaterialUnit(i).UnitLargeName
                itemList.Value = listMaterialUnit(i).UnitLargeID
                Me.ddlUnit.Items.Add(itemList)
                ' If several units match, the last match wins. If none match, selectedUnitId stays
                ' 0 and no explicit selection is made, so the first item stays selected.
                If (selUnitID > -1) Then

                    If listMaterialUnit(i).UnitLargeID = selUnitID Then
                        selectedUnitId = listMaterialUnit(i).UnitLargeID
                        defaultPrice = listMaterialUnit(i).DefaultPrice
                    End If
                Else
                    If listMaterialUnit(i).IsDefault Then
                        selectedUnitId = listMaterialUnit(i).UnitLargeID
                        defaultPrice = listMaterialUnit(i).DefaultPrice
                    End If
                End If
            Next
        Else
            ' A material with no units, or material 0, gets a single "--" item with value -1.
            Me.ddlUnit.Items.Insert(0, "--")
            Me.ddlUnit.Items(0).Value = -1
        End If

        If (selectedUnitId > 0) Then
            Me.ddlUnit.SelectedValue = selectedUnitId
        End If

        ' btnSaveMaterial_ServerClick reads hdfMaterialID on the next postback. The quantity and
        ' unit come from the posted controls.
        Me.hdfMaterialID.Value = materialID
        Me.hdfMaterialUnitID.Value = selectedUnitId
        Me.hdfDocDetailID.Value = editDocDetailID
    End Sub

    ''' <summary>
    ''' Reloads the document named in the query string and updates the entry row for the code now in
    ''' txtCode. If the load fails, it falls back to the staff's working document.
    ''' </summary>
    Public Sub InitailMaterialInControl(ByVal actionBy As FocusControl)
        Dim reVal As String = ""
        Dim amount As Decimal = 0
        If (Me.LoadNewDocument(Request.QueryString("DocumentShopID"), _
                                     Request.QueryString("DocumentID"), _
                                     Request.QueryString("OldDocumentShopID"), _
                                     Request.QueryString("OldDocumentID"), _
                                     reVal) = True) Then

            Call DisableButton(docData)

            ' txtCode_TextChanged passes Code here, which goes to the lookup branch. The branch
            ' that re-renders the edited line needs ModeEdit together with Initail.
            If Not (Request.QueryString("ModeEdit") Is Nothing) And actionBy = FocusControl.Initail Then
                Call ShowReport(docData, FocusControl.Initail) ' show editing information
            Else
                Dim listMaterialInfo As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, Me.txtCode.Text, reVal)
                If listMaterialInfo.Count > 0 Then
                    Me.btnSaveMaterial.Disabled = False
                    Me.lbMaterialName.Text = Server.HtmlEncode(listMaterialInfo(0).MaterialName)
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Black
                    Me.txtAmount.Text = listMaterialInfo(0).AddAmount.ToString(Me.formatObject.MaterialQtyFormat, Me.InvC)
                    ' fill the unit list
                    Call UnitName(docData, FocusControl.Code, -1, listMaterialInfo(0).MaterialID, -1, Request.QueryString("DocumentShopID"))

                    If IsNumeric(Me.txtAmount.Text) Then
                        amount = Me.txtAmount.Text
                    End If
                Else
                    Me.btnSaveMaterial.Disabled = True
                    Me.lbMaterialName.Text = "No Data"
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Red
                    Me.txtAmount.Text = Zero.ToString(Me.formatObject.MaterialQtyFormat, Me.InvC)
                    Me.txtCode.Focus()
                    ' fill the unit list
                    Call UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                End If
            End If
        Else
            Me.msgResponse.Text = reVal
            Call CheckDocument(staffID, reVal, False, docData)
            Call DisableButton(docData)
            Call ShowReport(docData, FocusControl.Initail)
        End If
    End Sub

    ''' <summary>
    ''' Like InitailMaterialInControl, but it keeps the typed quantity and the current unit. When
    ''' updateRows is True, materialCode is used instead of the text box. In ModeEdit the whole edit
    ''' row is redrawn by ShowReport.
    ''' </summary>
    Public Sub SetMaterialInControl(ByVal focusControls As FocusControl, ByVal materialCode As String, ByVal updateRows As Boolean)
        Dim reVal As String = ""
        Dim searchCode As String = ""
        Dim amount As Decimal = 0
        If (Not updateRows) Then
            searchCode = Me.txtCode.Text
        Else
            searchCode = materialCode
        End If
        ' The text is converted directly to Decimal, so txtAmount must hold numeric text when this
        ' is called.
        amount = Me.txtAmount.Text

        If (Me.LoadNewDocument(Request.QueryString("DocumentShopID"), _
                                     Request.QueryString("DocumentID"), _
                                     Request.QueryString("OldDocumentShopID"), _
                                     Request.QueryString("OldDocumentID"), _
                                     reVal) = True) Then

            Call DisableButton(docData)

            If Not (Request.QueryString("ModeEdit") Is Nothing) Then
                Call ShowReport(docData, focusControls) ' show editing information
            Else
                Dim listMaterialInfo As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, searchCode, reVal)
                If listMaterialInfo.Count > 0 Then
                    Me.btnSaveMaterial.Disabled = False
                    Me.lbMaterialName.Text = Server.HtmlEncode(listMaterialInfo(0).MaterialName)
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Black
                    Me.txtAmount.Text = amount.ToString(Me.formatObject.MaterialQtyFormat, Me.InvC)
                    ' fill the unit list
                    Call UnitName(docData, focusControls, -1, listMaterialInfo(0).MaterialID, Me.ddlUnit.SelectedValue, Request.QueryString("DocumentShopID"))

                    If IsNumeric(Me.txtAmount.Text) Then
                        amount = Me.txtAmount.Text
                    End If
                Else
                    Me.btnSaveMaterial.Disabled = True
                    Me.lbMaterialName.Text = "No Data"
                    Me.lbMaterialName.ForeColor = System.Drawing.Color.Red
                    Me.txtAmount.Text = Zero.ToString(Me.formatObject.MaterialQtyFormat, Me.InvC)
                    ' fill the unit list
                    Call UnitName(docData, focusControls, -1, 0, Me.ddlUnit.SelectedValue, Request.QueryString("DocumentShopID"))
                End If

                Select Case focusControls
                    Case FocusControl.Amount
                        Me.ddlUnit.Focus()
                    Case FocusControl.Unit
                        Me.btnSaveMaterial.Focus()
                End Select

            End If

        Else

            Me.msgResponse.Text = reVal
            Call CheckDocument(staffID, reVal, False, docData)
            Call DisableButton(docData)
            Call ShowReport(docData, FocusControl.Initail)

        End If
    End Sub
#End Region


#Region "Members associated with document"

    ''' <summary>
    ''' The document is reloaded from the query-string IDs before the material is added, because
    ''' docData starts empty on a postback. The module's message comes back through resultText
    ''' whether the load fails or the add fails.
    ''' </summary>
    Public Function AddMaterialInDocDetial(ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByRef resultText As String) As Boolean
        Dim indexList As Integer = 0

        If (Me.LoadNewDocument(Request.QueryString("DocumentShopID"), _
                               Request.QueryString("DocumentID"), _
                               Request.QueryString("OldDocumentShopID"), _
                               Request.QueryString("OldDocumentID"), _
                               resultText) = True) Then

            If Not objInv.PrefinishDocument_AddMaterialInDocDetail(docData, materialId, Amount, UnitId, indexList, True, resultText) Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' indexList is the list position that ShowReport saved in hdfIndexList. It names the line to
    ''' change within the reloaded docData.
    ''' </summary>
    Public Function UpdateMaterialInDocDetial(ByVal indexList As Integer, ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByRef resultText As String) As Boolean
        If (Me.LoadNewDocument(Request.QueryString("DocumentShopID"), _
                               Request.QueryString("DocumentID"), _
                               Request.QueryString("OldDocumentShopID"), _
                               Request.QueryString("OldDocumentID"), _
                               resultText) = True) Then

            If Not objInv.PrefinishDocument_UpdateDocDetail(docData, indexList, materialId, Amount, UnitId, resultText) Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' docDetailId holds the DocDetailID values from the ticked row checkboxes. The document is
    ''' reloaded first so the module works on its current lines.
    ''' </summary>
    Public Function DeleteMaterialInDocDetail(ByVal docDetailId() As Integer, ByRef resultText As String) As Boolean

        If (Me.LoadNewDocument(Request.QueryString("DocumentShopID"), _
                               Request.QueryString("DocumentID"), _
                               Request.QueryString("OldDocumentShopID"), _
                               Request.QueryString("OldDocumentID"), _
                               resultText) = True) Then

            If objInv.DeleteDocDetail(docDetailId, docData.PrefinishDocument, resultText) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the materials found for the code, which may be none. Callers check Count and use
    ''' only the first entry.
    ''' </summary>
    Public Function SearchMaterialByCodeAndName(ByVal docData As PrefinishDocument_Data, ByVal searchCode As String, ByRef resultText As String) As List(Of ListMaterialDetail_Data)

        Dim listMaterial As New List(Of POSInventoryPOROModule.ListMaterialDetail_Data)

        Call objInv.Material_GetMaterialByCode(searchCode, docData.PrefinishDocument, listMaterial, resultText)

        Return listMaterial
    End Function

    ''' <summary>
    ''' Returns the HTML-encoded first and last name separated by two spaces, or an empty string
    ''' when the lookup fails.
    ''' </summary>
    Public Function StaffInfo(ByVal staffId As Integer) As String
        Dim message As String = ""
        Dim objSTaff As ClsWebInventory.Staff_Data
        Dim isResult As Boolean = ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, staffId, objSTaff, message)
        Dim reText As String = ""

        If (isResult = True) Then
            reText = Server.HtmlEncode(objSTaff.StaffFirstName & "  " & objSTaff.StaffLastName)
        Else
            reText = ""
        End If
        Return reText
    End Function

    ''' <summary>
    ''' Creates a new document dated from the chosen date lists. The hidden ID fields are set on
    ''' both success and failure, so the redirect that follows always carries whatever IDs docData
    ''' holds.
    ''' </summary>
    Public Function CreateNewDocument(ByRef resultText As String, ByVal documentdate As Date) As Boolean
        Dim InventoryID As Integer
        ' A -1 selection means no inventory was picked, and the inventory from the query string is
        ' used instead.
        If Me.ddlInv.SelectedValue = -1 Then
            InventoryID = InvId
        Else
            InventoryID = Me.ddlInv.SelectedValue
        End If

        If objInv.PrefinishDocument_NewDocument(InventoryID, documentdate, 0, 0, docData, resultText) Then
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Creates a document from the template identified by documentId and documentShopId, dated now.
    ''' As in the other overload, the inventory falls back to InvId on -1, and the hidden fields are
    ''' set either way.
    ''' </summary>
    Public Function CreateNewDocument(ByVal documentId As Integer, ByVal documentShopId As Integer, ByVal documentStatusId As Integer, ByVal refDocumentShopID As Integer, ByRef resultText As String) As Boolean
        Dim InventoryID As Integer
        Dim documentdate As DateTime
        If Me.ddlInv.SelectedValue = -1 Then
            InventoryID = InvId
        Else
            InventoryID = Me.ddlInv.SelectedValue
        End If

        documentdate = DateTime.Now

        If objInv.PrefinishDocument_NewDocumentFromTemplate(InventoryID, documentdate, 0, 0, documentId, documentShopId, docData, resultText) Then
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes docData with the header values to the database. Afterwards the hidden fields are
    ''' refreshed from docData so the redirect uses the stored IDs.
    ''' </summary>
    Public Function SaveDocument(ByVal inventoryID As Integer, ByVal toventoryID As Integer, _
                                 ByVal DocumentDate As Date, ByVal note As String, _
                                 ByVal invoiceNo As String, ByVal DueDate As Date, _
                                 ByRef resultText As String) As Boolean
        If objInv.PrefinishDocument_SaveDocumentDataIntoDB(docData, inventoryID, DocumentDate, note, invoiceNo, DueDate, resultText) Then
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Cancels as staffID. docData is ByRef, and the hidden fields are refreshed from it after the
    ''' call.
    ''' </summary>
    Public Function CancelDocment(ByRef docData As PrefinishDocument_Data, ByRef resultText As String) As Boolean
        If objInv.PrefinishDocument_CancelDocument(docData, staffID, resultText) Then
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function


    ''' <summary>
    ''' Approval is attempted only after CheckApproveDateDocument accepts the date. The approve call
    ''' then receives the date that check returned.
    ''' </summary>
    Public Function ApproveDocument(ByRef docData As PrefinishDocument_Data, ByRef resultText As String) As Boolean
        Dim DocumentDate As Date
        If (CheckApproveDateDocument(docData, DocumentDate, resultText) = True) Then
            If objInv.PrefinishDocument_ApproveDocumentData(docData, DocumentDate, staffID, resultText) Then
                Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
                Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
                Return True
            Else
                Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
                Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' When the date check fails, newDocumentDate is reset to the document's own date. In that case
    ''' ApproveDocument does not approve.
    ''' </summary>
    Public Function CheckApproveDateDocument(ByRef docData As PrefinishDocument_Data, ByRef newDocumentDate As Date, ByRef resultText As String) As Boolean
        If Me.objInv.Document_CheckValidDateForApproveDocument(docData.PrefinishDocument, newDocumentDate, resultText) = False Then
            newDocumentDate = docData.PrefinishDocument.DocumentDate
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the module reports enough stock, and it fills dtMaterialInStock with
    ''' the per-material amounts.
    ''' </summary>
    Public Function CheckMaterialInSockForTransfer(ByVal docData As PrefinishDocument_Data, ByRef dtMaterialInStock As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean

        If Me.objInv.PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(docData, dtMaterialInStock) = True Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Finds the staff member's working document of type 12. A status-0 document is cancelled and
    ''' rendered at once. The hidden fields are set from docData in every case, so later redirects
    ''' point to what was found.
    ''' </summary>
    Public Function CheckDocument(ByVal StaffID As Integer, ByRef resultText As String, ByRef foundDocument As Boolean, ByRef docData As PrefinishDocument_Data) As Boolean
        If Me.objInv.SearchWorkingDocumentForThisStaff(StaffID, DocumentTypeID, foundDocument, docData.PrefinishDocument, resultText) = True Then
            If docData.PrefinishDocument.DocumentStatus = 0 Then
                Call Me.objInv.CancelDocument(docData.PrefinishDocument, resultText)
                Call ShowReport(docData, FocusControl.Initail)
            End If

            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads a document by ID, passing the old IDs along as well. The hidden fields always end up
    ''' with docData's IDs, even when the load fails.
    ''' </summary>
    Public Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean

        If objInv.PrefinishDocument_LoadPrefinishDocument(DocID, ShopID, oldDocID, oldShopID, docData, resultText) = True Then

            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function

#End Region

    ''' <summary>
    ''' Closes the connection opened in Page_Load at the end of every request.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

#Region "Handles Current Web Page Events"

    ' The date that the year, month and day lists give; a day past the month's end is its last day.
    Private Function ListDate(ByVal ddlYear As DropDownList, ByVal ddlMonth As DropDownList, ByVal ddlDay As DropDownList) As DateTime
        ' Example: day 31 chosen with month 4 gives day 30, because DaysInMonth returns 30. A -1
        ' in any list cannot form a date, so callers must check for -1 first.
        Return New DateTime(ddlYear.SelectedValue, ddlMonth.SelectedValue, Math.Min(CInt(ddlDay.SelectedValue), DateTime.DaysInMonth(ddlYear.SelectedValue, ddlMonth.SelectedValue)))
    End Function

    ''' <summary>
    ''' On success, the browser is redirected to Action=1 with the new IDs.
    ''' </summary>
    Protected Sub btnCreateDocument_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreateDocument.ServerClick
        Dim reVal As String = ""
        Dim documentDate As DateTime = ListDate(RdoDocs_DdlYear, RdoDocs_DdlMonth, RdoDocs_DdlDay) ' convert date for create document
        Dim isResult As Boolean = CreateNewDocument(reVal, documentDate)

        If isResult = True Then
            Response.Redirect("PrefinishDocument.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
        Else
            Me.msgResponse.Text = reVal
            Dim foundDocument As Boolean
            Call CheckDocument(staffID, reVal, foundDocument, docData)
            Call DisableButton(docData)
            Call ShowReport(docData, FocusControl.Initail)
            ' The redirect ends the response, so the rendering above does not reach the browser.
            ' Page_Load at Action=1 then loads the IDs held in the hidden fields, or the working
            ' document if DocumentID is 0.
            Response.Redirect("PrefinishDocument.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
        End If
    End Sub

    ''' <summary>
    ''' Reloads the document, reads the dates and text fields, and saves. On success it redirects to
    ''' Action=2 so the saved values are shown again. On failure it shows the message and falls back
    ''' to the staff's working document.
    ''' </summary>
    Protected Sub btnSave_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.ServerClick
        Dim reVal As String = ""
        Dim DueDate As DateTime
        Dim DocumentDate As DateTime = ListDate(RdoDocs_DdlYear, RdoDocs_DdlMonth, RdoDocs_DdlDay) ' convert date for create document
        Dim docId As Integer = 0
        Dim shopId As Integer = 0

        ' Right after a create, when Action is absent or 1, the IDs are taken from the hidden
        ' fields. Otherwise they come from the query string.
        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            docId = hdfDocumentID.Value
            shopId = hdfDocumentShopID.Value
        Else
            If Not Request.QueryString("DocumentID") Is Nothing Then docId = Request.QueryString("DocumentID")
            If Not Request.QueryString("DocumentShopID") Is Nothing Then shopId = Request.QueryString("DocumentShopID")
        End If
        If LoadNewDocument(shopId, docId, 0, 0, reVal) = True Then

            ' DueDate is set only when all three due parts are chosen. Otherwise it stays
            ' DateTime.MinValue, which ShowReport shows as -1.
            If RdoDues_DdlDay.SelectedValue > -1 And RdoDues_DdlMonth.SelectedValue > -1 And RdoDues_DdlYear.SelectedValue > -1 Then
                DueDate = ListDate(RdoDues_DdlYear, RdoDues_DdlMonth, RdoDues_DdlDay)
            End If

            ' Single quotes and equals signs are removed from the note and reference before
            ' saving. Example: a note of a'b=c is stored as abc.
            Dim isResult As Boolean = SaveDocument(Me.ddlInv.SelectedValue, Me.ddlToInv.SelectedValue, DocumentDate, Me.txtNote.Text.Replace("'", "").Replace("=", ""), Me.txtInvoice.Text.Replace("'", "").Replace("=", ""), DueDate, reVal)
            If isResult = False Then
                Me.msgResponse.Text = reVal
                Dim foundDocument As Boolean
                Call CheckDocument(staffID, reVal, foundDocument, docData)
                Call DisableButton(docData)
                Call ShowReport(docData, FocusControl.Initail)
            Else
                Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same choice of IDs as btnSave. The document is cancelled only after it loads, and
    ''' on success the page redirects to Action=2 to show the new status.
    ''' </summary>
    Protected Sub btnCancelDocment_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancelDocment.ServerClick
        Dim resVal As String = ""
        Dim docId As Integer = 0
        Dim shopId As Integer = 0

        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            docId = Me.hdfDocumentID.Value
            shopId = Me.hdfDocumentShopID.Value
        Else
            If Not Request.QueryString("DocumentID") Is Nothing Then docId = Request.QueryString("DocumentID")
            If Not Request.QueryString("DocumentShopID") Is Nothing Then shopId = Request.QueryString("DocumentShopID")
        End If
        If LoadNewDocument(shopId, docId, 0, 0, resVal) = True Then
            Dim isResult As Boolean = CancelDocment(docData, resVal)
            If (isResult = False) Then
                Me.msgResponse.Text = resVal
                Dim foundDocument As Boolean
                Call CheckDocument(staffID, resVal, foundDocument, docData)
                Call DisableButton(docData)
                Call ShowReport(docData, FocusControl.Initail)
            Else
                Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Opens the document search in a new window, passing the current IDs, the selected inventories
    ''' and pms_url. The script is registered under the key "KEY" for this page type.
    ''' </summary>
    Protected Sub btnSeachDocument_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSeachDocument.ServerClick
        Dim popUpWindow As String = ""
        popUpWindow = "window.open('SearchDocumentPrefinish.aspx?RequestFormID=PrefinishDocument&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & "&selInvID=" & Me.ddlInv.SelectedValue & "&selToInvID=" & Me.ddlToInv.SelectedValue & Me.pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", popUpWindow, True)
    End Sub

    ''' <summary>
    ''' A postback triggered by a change to the material code.
    ''' </summary>
    Protected Sub txtCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCode.TextChanged
        Call InitailMaterialInControl(FocusControl.Code)
    End Sub

    ''' <summary>
    ''' Adds the entry row as a new line when Action is 2, or updates the line at hdfIndexList when
    ''' Action is 3. Any other Action does nothing. Success redirects to Action=2, which shows a
    ''' clean entry row.
    ''' </summary>
    Protected Sub btnSaveMaterial_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveMaterial.ServerClick
        Try
            Dim reVal As String = ""
            Dim amount As Decimal = 0
            Dim isFound As Boolean
            ' A quantity that is not numeric is sent as 0.
            If IsNumeric(Me.txtAmount.Text) Then amount = Me.txtAmount.Text

            If Request.QueryString("Action") = 2 Then
                If (Me.AddMaterialInDocDetial(Me.hdfMaterialID.Value, amount, Me.ddlUnit.SelectedValue, reVal) = True) Then
                    Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
                Else
                    Me.msgResponse.Text = reVal
                    Call CheckDocument(staffID, reVal, isFound, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)
                End If
            ElseIf Request.QueryString("Action") = 3 Then
                If (Me.UpdateMaterialInDocDetial(Me.hdfIndexList.Value, Me.hdfMaterialID.Value, amount, Me.ddlUnit.SelectedValue, reVal) = True) Then
                    Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
                Else
                    Me.msgResponse.Text = reVal
                    Call CheckDocument(staffID, reVal, isFound, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)
                End If
            End If

        Catch ex As Exception
            Me.msgResponse.Text = ex.Message
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Leaves line editing by returning to Action=2 for the same document.
    ''' </summary>
    Protected Sub btnCancelMaterial_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelMaterial.ServerClick
        Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
    End Sub

    ''' <summary>
    ''' Reloads the document with the same ID choice as btnSave and approves it through
    ''' ApproveDocument. On success it redirects to Action=2 to show the approved state.
    ''' </summary>
    Protected Sub btnAppove_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnAppove.ServerClick
        Dim reVal As String = ""
        Dim docId As Integer = 0
        Dim shopId As Integer = 0

        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Dim AllowTranferWhenNoMaterialInStock As Integer = 2

        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            docId = Me.hdfDocumentID.Value
            shopId = Me.hdfDocumentShopID.Value
        Else
            If Not Request.QueryString("DocumentID") Is Nothing Then docId = Request.QueryString("DocumentID")
            If Not Request.QueryString("DocumentShopID") Is Nothing Then shopId = Request.QueryString("DocumentShopID")
        End If

        ' Reads AllowTranferWhenNoMaterialInStock from the property table. It keeps 2 when the
        ' table has no rows or the query fails.
        strSql = "select AllowTranferWhenNoMaterialInStock from property"
        Try
            dt = objDB.List(strSql, objCnn)
            If (dt.Rows.Count > 0) Then
                AllowTranferWhenNoMaterialInStock = dt.Rows(0).Item("AllowTranferWhenNoMaterialInStock")
            End If
        Catch ex As Exception
            AllowTranferWhenNoMaterialInStock = 2
        End Try

        If LoadNewDocument(shopId, docId, 0, 0, reVal) = True Then
            Dim isResult As Boolean = ApproveDocument(docData, reVal)
            If (isResult = False) Then
                Me.msgResponse.Text = reVal
                Dim foundDocument As Boolean
                Call CheckDocument(staffID, reVal, foundDocument, docData)
                Call DisableButton(docData)
                Call ShowReport(docData, FocusControl.Initail)
            Else
                Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the lines whose checkboxes are ticked. The posted chk field joins the ticked values
    ''' with commas, and each value is converted to Integer.
    ''' </summary>
    Protected Sub btnDelete_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.ServerClick
        Dim idLists As String = ""
        Dim listID() As Integer
        Dim reVal As String = ""
        idLists = Request.Form("chk")
        Dim idList As String = ""
        Dim ids() As String
        Dim i1 As Integer

        If idLists <> "" Then
            idList = idLists
            ' Example: "12,15" splits into two strings, and the array grows one slot at a time to
            ' {12, 15}. A single value such as "12" gives {12}.
            If idList.IndexOf(",") >= 0 Then
                ids = idList.Split(","c)
                listID = New Integer() {}
                For i1 = 0 To ids.Length - 1
                    ReDim Preserve listID(listID.Length)
                    listID(listID.Length - 1) = ids(i1)
                Next
            Else
                listID = New Integer() {}
                ReDim Preserve listID(listID.Length)
                listID(listID.Length - 1) = idList
            End If
        Else
            ' With nothing ticked, the array still gets one element holding 0. listID.Count is
            ' therefore 1, and the delete call receives {0}.
            listID = New Integer() {}
            ReDim Preserve listID(listID.Length)
        End If
        If listID.Count > 0 Then
            ' Deleting works the same for Action 2 and 3. Both redirect to Action=2 on success.
            If Request.QueryString("Action") = 2 Then
                If (Me.DeleteMaterialInDocDetail(listID, reVal) = True) Then
                    Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
                Else
                    Me.msgResponse.Text = reVal
                    Dim foundDocument As Boolean
                    Call CheckDocument(staffID, reVal, foundDocument, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)
                End If
            ElseIf Request.QueryString("Action") = 3 Then
                If (Me.DeleteMaterialInDocDetail(listID, reVal) = True) Then
                    Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "")
                Else
                    Me.msgResponse.Text = reVal
                    Dim foundDocument As Boolean
                    Call CheckDocument(staffID, reVal, foundDocument, docData)
                    Call DisableButton(docData)
                    Call ShowReport(docData, FocusControl.Initail)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Changing the source inventory rebuilds the destination list for the newly selected
    ''' inventory.
    ''' </summary>
    Protected Sub ddlInv_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddlInv.SelectedIndexChanged
        Call ToShopInfo(0, Me.ddlInv.SelectedValue)
    End Sub

    ''' <summary>
    ''' Opens the search page in a new window with Action=4. This is the value Page_Load treats as
    ''' creating a document from the template identified by DocumentID and DocumentShopID.
    ''' </summary>
    Protected Sub btnSearchRequestDocument_ServerClick(sender As Object, e As System.EventArgs) Handles btnSearchRequestDocument.ServerClick
        Dim popUpWindow As String = ""
        popUpWindow = "window.open('SearchDocumentPrefinish.aspx?Action=4&RequestFormID=PrefinishDocument&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & _
                                    "&selInvID=" & Me.ddlInv.SelectedValue & "&selToInvID=" & Me.ddlToInv.SelectedValue & Me.pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", popUpWindow, True)
    End Sub

    ''' <summary>
    ''' Opens the report page in a new window for the current document IDs and the selected source
    ''' inventory.
    ''' </summary>
    Protected Sub btnPrint_ServerClick(sender As Object, e As EventArgs) Handles btnPrint.ServerClick
        Dim popUpWindow As String = ""

        popUpWindow = "window.open('Report/CRReportTransferDocument.aspx?viewRPT=1" & _
                      "&DocumentID=" & Me.hdfDocumentID.Value & _
                      "&DocumentShopID=" & Me.hdfDocumentShopID.Value & _
                      "&selInvID=" & Me.ddlInv.SelectedValue & Me.pms_url & _
                      "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", popUpWindow, True)
    End Sub

    ''' <summary>
    ''' Like the other popups, this one opens only when checkConHQ is True. The current Action is
    ''' passed on to the material search page.
    ''' </summary>
    Protected Sub btnSearchMaterial_ServerClick(sender As Object, e As System.EventArgs) Handles btnSearchMaterial.ServerClick
        If checkConHQ = False Then Exit Sub
        Dim popUpWindow As String = ""
        popUpWindow = "window.open('SearchMaterials.aspx?Action=" & Request.QueryString("Action") & "&RequestFormID=PrefinishDocument" & _
                      "&DocumentID=" & Me.hdfDocumentID.Value & _
                      "&DocumentShopID=" & Me.hdfDocumentShopID.Value & Me.pms_url & _
                      "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", popUpWindow, True)
    End Sub

    ''' <summary>
    ''' Opens the summary page with Load=4 for the current document. selInvID is always 1 here,
    ''' whatever ddlInv holds.
    ''' </summary>
    Protected Sub btnCreateDocumentfromTemplate_ServerClick(sender As Object, e As System.EventArgs) Handles btnCreateDocumentfromTemplate.ServerClick
        Dim popUpWindow As String = ""
        popUpWindow = "window.open('SummaryPrefinishDocument.aspx?Load=4&DocumentID=" & Me.hdfDocumentID.Value & _
                      "&DocumentShopID=" & Me.hdfDocumentShopID.Value & Me.pms_url & "&selInvID=1','_blank','location=1,status=1,scrollbars=1,width=800,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", popUpWindow, True)
    End Sub

#End Region

End Class
