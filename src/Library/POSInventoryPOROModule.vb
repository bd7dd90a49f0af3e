Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSInventoryPOROModule

    ''' <summary>
    ''' One line of a document, as LoadHeader reads it with its material and unit names; DocDetailID
    ''' is 0 until the line is stored.
    ''' </summary>
    Public Class DocDetail_Data
        Public DocDetailID As Integer
        Public MaterialCode As String
        Public MaterialName As String
        Public Amount As Decimal
        Public UnitID As Integer
        Public UnitName As String
    End Class

    ' A document's header and lines; an empty header holds no document.
    Public Class Document_Data
        Public DocumentID As Integer
        Public DocumentShopID As Integer
        Public DocumentTypeName As String = ""
        ''' <summary>
        ''' LoadHeader fills this with the type's DocumentTypeHeader followed by the stored number
        ''' padded to five digits.
        ''' </summary>
        Public DocumentNumber As String = ""
        ''' <summary>
        ''' -1 marks a header that holds no document; SearchWorkingDocumentForThisStaff tests it,
        ''' and loaded headers get the stored status.
        ''' </summary>
        Public DocumentStatus As Integer = -1
        Public DocumentInventoryID As Integer
        Public DocumentDate As Date
        Public DueDate As Date
        Public DocumentRefNumber As String = ""
        Public DocumentNote As String = ""
        Public InsertStaffID As Integer
        Public UpdateStaffID As Integer
        Public ApproveDocStaffID As Integer
        Public CancelStaffID As Integer
        ''' <summary>
        ''' Created empty, so lines can be added to a header that was never loaded.
        ''' </summary>
        Public DocDetailList As New List(Of DocDetail_Data)
    End Class

    ''' <summary>
    ''' Holds the header that the PrefinishDocument_ methods read and that the load methods replace.
    ''' </summary>
    Public Class PrefinishDocument_Data
        Public PrefinishDocument As New Document_Data
    End Class

    Public Class ListInventory_Data
        Public InventoryID As Integer
        Public InventoryName As String
    End Class

    ''' <summary>
    ''' UnitLargeID and UnitLargeName hold whichever unit of the material the row is, not only a
    ''' large one; IsDefault is true where the stored IsDefault is 1.
    ''' </summary>
    Public Class MaterialUnitForDocDetail_Data
        Public UnitLargeID As Integer
        Public UnitLargeName As String
        Public DefaultPrice As Decimal
        Public IsDefault As Boolean
    End Class

    ''' <summary>
    ''' Material_GetMaterialByCode sets AddAmount to 1 for each match.
    ''' </summary>
    Public Class ListMaterialDetail_Data
        Public MaterialID As Integer
        Public MaterialName As String
        Public AddAmount As Decimal
    End Class

    ''' <summary>
    ''' Both amounts are in the material's base unit, as
    ''' PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument
    ''' computes them with UnitRatio.
    ''' </summary>
    Public Class MaterialTransferAndCurrentAmount_Data
        Public MaterialID As Integer
        Public TransferAmount As Decimal
        Public CurrentAmount As Decimal
    End Class

    ' The documents of one staff working in one inventory; a document is keyed by DocumentID and DocumentShopID,
    ' the inventory where it was made.
    Public Class POSInventoryPOROModule

        ''' <summary>
        ''' Every document this class inserts gets this type, and LoadHeader finds only documents of
        ''' it, so a DocumentID of any other type reads as not found.
        ''' </summary>
        Private Const PrefinishDocumentTypeID As Integer = 12
        Private ReadOnly objDB As CDBUtil
        Private ReadOnly objCnn As MySqlConnection
        ''' <summary>
        ''' The acting staff: InsertDocument stamps it as InsertStaffID and the save stamps it as
        ''' UpdateStaffID.
        ''' </summary>
        Private ReadOnly staffID As Integer
        ''' <summary>
        ''' The inventory the documents are made in: new documents store it as ShopID, and an
        ''' emptied header is set to it.
        ''' </summary>
        Private ReadOnly inventoryID As Integer
        Private ReadOnly langID As Integer

        Public Sub New(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal inventoryID As Integer, ByVal langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.staffID = staffID
            Me.inventoryID = inventoryID
            Me.langID = langID
        End Sub

#Region "Staff rights"

        ''' <summary>
        ''' Each read of these properties runs a query, so a changed role shows at once.
        ''' </summary>
        Public ReadOnly Property StaffCanPODocument As Boolean
            Get
                Return StaffRight("CanCreateDocument")
            End Get
        End Property

        Public ReadOnly Property StaffCanApproveDocument As Boolean
            Get
                Return StaffRight("CanApproveDocument")
            End Get
        End Property

        Public ReadOnly Property StaffCanCancelDocument As Boolean
            Get
                Return StaffRight("CanCancelDocument")
            End Get
        End Property

        Private Function StaffRight(ByVal rightColumn As String) As Boolean
            ' The right is a column of the staff's role, read for the staff this object was made
            ' for.
            Dim table As DataTable = objDB.List("SELECT r." & rightColumn & " FROM staff s JOIN staffrole r ON r.StaffRoleID = s.StaffRoleID WHERE s.StaffID = @p0", objCnn, staffID)
            ' Only a value of 1 grants the right; a staff ID with no row gives False.
            Return table.Rows.Count > 0 AndAlso table.Rows(0)(0) = 1
        End Function

#End Region

#Region "Inventories"

        ' The inventories that a staff role works in.
        Public Function ListInventoryName(ByVal staffRoleID As Integer, ByVal documentTypeID As Integer, ByRef listInventory As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
            Dim shops As New List(Of ClsWebInventory.Shop_Data)
            ' InventoryDefault replaces shops with its own list and leaves resultText as it is.
            ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, shops, resultText)
            ' listInventory must not be Nothing; InventoryList appends to it, and entries it
            ' already held count toward the result.
            Return InventoryList(listInventory, shops)
        End Function

        ' The inventories that a document made in one inventory may name beside it: all the others.
        Public Function ListInventoryViewForSelectInventory(ByVal fromInventoryID As Integer, ByVal documentTypeID As Integer, ByRef listInventory As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
            ' fromInventoryID itself is left out of the list; listInventory is appended to as in
            ' ListInventoryName.
            Return InventoryList(listInventory, ClsWebInventory.Shops.GetToInventoryView(objDB, objCnn, fromInventoryID, 0))
        End Function

        Private Shared Function InventoryList(ByVal listInventory As List(Of ListInventory_Data), ByVal shops As List(Of ClsWebInventory.Shop_Data)) As Boolean
            For Each shop As ClsWebInventory.Shop_Data In shops
                listInventory.Add(New ListInventory_Data With {.InventoryID = shop.ProductLevelID, .InventoryName = shop.ProductLevelName})
            Next
            ' True when the list holds at least one entry after appending.
            Return listInventory.Count > 0
        End Function

#End Region

#Region "Document"

        ' This staff's latest new (status 0) document of a type. Where there is none, the header stays as it is,
        ' and an empty one is set to this inventory.
        Public Function SearchWorkingDocumentForThisStaff(ByVal staffID As Integer, ByVal documentTypeID As Integer, ByRef foundDocument As Boolean, ByRef header As Document_Data, ByRef resultText As String) As Boolean
            ' staffID here is the parameter, which hides the field, so any staff's document can be
            ' looked up; the newest by InsertDate wins, and DocumentID breaks a tie.
            Dim table As DataTable = objDB.List("SELECT DocumentID, ShopID FROM document WHERE InsertStaffID = @p0 AND DocumentTypeID = @p1 AND DocumentStatus = 0 ORDER BY InsertDate DESC, DocumentID DESC LIMIT 1", objCnn, staffID, documentTypeID)
            foundDocument = table.Rows.Count > 0
            ' The result is LoadHeader's, which finds only documents of PrefinishDocumentTypeID,
            ' so foundDocument can be True while False is returned for another documentTypeID.
            If foundDocument Then Return LoadHeader(table.Rows(0)("DocumentID"), table.Rows(0)("ShopID"), header, resultText)
            ' header must not be Nothing here, as its status is read.
            If header.DocumentStatus = -1 Then header.DocumentInventoryID = inventoryID
            Return False
        End Function

        ' Discards a new document and leaves the header empty.
        Public Function CancelDocument(ByRef header As Document_Data, ByRef resultText As String) As Boolean
            ' Only a new (status 0) document is deleted; its lines are deleted only when the
            ' header row was, so a working or approved document keeps both.
            If objDB.sqlExecute("DELETE FROM document WHERE DocumentID = @p0 AND ShopID = @p1 AND DocumentStatus = 0", objCnn, header.DocumentID, header.DocumentShopID) > 0 Then
                objDB.sqlExecute("DELETE FROM docdetail WHERE DocumentID = @p0 AND ShopID = @p1", objCnn, header.DocumentID, header.DocumentShopID)
            End If
            ' The header is emptied and True returned even when no row was deleted, e.g. for a
            ' document already working.
            header = New Document_Data With {.DocumentInventoryID = inventoryID}
            Return True
        End Function

        Public Function PrefinishDocument_NewDocument(ByVal documentInventoryID As Integer, ByVal documentDate As Date, ByVal toInventoryID As Integer, ByVal vendorID As Integer, ByRef docData As PrefinishDocument_Data, ByRef resultText As String) As Boolean
            ' Loads with shopID set to this object's inventory, the ShopID that InsertDocument
            ' just wrote; the two old IDs are passed as 0.
            Return PrefinishDocument_LoadPrefinishDocument(InsertDocument(documentInventoryID, documentDate), inventoryID, 0, 0, docData, resultText)
        End Function

        ' A new document that holds the lines of another one.
        Public Function PrefinishDocument_NewDocumentFromTemplate(ByVal documentInventoryID As Integer, ByVal documentDate As Date, ByVal toInventoryID As Integer, ByVal vendorID As Integer, ByVal templateDocumentID As Integer, ByVal templateShopID As Integer, ByRef docData As PrefinishDocument_Data, ByRef resultText As String) As Boolean
            ' The template may be of any type and status; only its DocumentID and ShopID pair must
            ' exist.
            If objDB.List("SELECT DocumentID FROM document WHERE DocumentID = @p0 AND ShopID = @p1", objCnn, templateDocumentID, templateShopID).Rows.Count = 0 Then
                resultText = "The document to copy was not found."
                Return False
            End If
            Dim documentID As Integer = InsertDocument(documentInventoryID, documentDate)
            ' Copies each template line's material, unit and amount under the new document and
            ' this object's ShopID, in the template's DocDetailID order; a template with no lines
            ' gives an empty document.
            objDB.sqlExecute("INSERT INTO docdetail (DocumentID, ShopID, MaterialID, UnitID, Amount) SELECT @p0, @p1, MaterialID, UnitID, Amount FROM docdetail WHERE DocumentID = @p2 AND ShopID = @p3 ORDER BY DocDetailID", objCnn, documentID, inventoryID, templateDocumentID, templateShopID)
            Return PrefinishDocument_LoadPrefinishDocument(documentID, inventoryID, 0, 0, docData, resultText)
        End Function

        ' Stores a new document of this staff and inventory, numbered after the last one of its type there; returns its DocumentID.
        Private Function InsertDocument(ByVal documentInventoryID As Integer, ByVal documentDate As Date) As Integer
            ' The number is the highest DocumentNumber of the same ShopID and type plus 1,
            ' computed in the same statement: 41 as highest gives 42, and the first document gets
            ' IFNULL's 0 + 1 = 1. The status starts at 0 (new) and only the date part of
            ' documentDate is kept.
            objDB.sqlExecute("INSERT INTO document (ShopID, DocumentTypeID, DocumentNumber, DocumentStatus, InventoryID, DocumentDate, InsertStaffID, InsertDate) " &
                             "SELECT @p0, @p1, IFNULL(MAX(DocumentNumber), 0) + 1, 0, @p2, @p3, @p4, NOW() FROM document WHERE ShopID = @p0 AND DocumentTypeID = @p1",
                             objCnn, inventoryID, PrefinishDocumentTypeID, documentInventoryID, documentDate.Date, staffID)
            ' LAST_INSERT_ID is kept per connection, so this must run on objCnn right after the
            ' insert.
            Return objDB.List("SELECT LAST_INSERT_ID()", objCnn).Rows(0)(0)
        End Function

        Public Function PrefinishDocument_LoadPrefinishDocument(ByVal documentID As Integer, ByVal shopID As Integer, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer, ByRef docData As PrefinishDocument_Data, ByRef resultText As String) As Boolean
            ' docData must not be Nothing; on failure PrefinishDocument keeps its old header and
            ' resultText says why.
            Return LoadHeader(documentID, shopID, docData.PrefinishDocument, resultText)
        End Function

        Private Function LoadHeader(ByVal documentID As Integer, ByVal shopID As Integer, ByRef header As Document_Data, ByRef resultText As String) As Boolean
            ' The inner join on documenttypename needs a name row in this object's langID, else
            ' the document reads as not found.
            Dim table As DataTable = objDB.List("SELECT d.*, t.DocumentTypeHeader, n.DocumentTypeName FROM document d JOIN documenttype t ON t.DocumentTypeID = d.DocumentTypeID " &
                                                "JOIN documenttypename n ON n.DocumentTypeID = d.DocumentTypeID AND n.LangID = @p2 " &
                                                "WHERE d.DocumentID = @p0 AND d.ShopID = @p1 AND d.DocumentTypeID = @p3", objCnn, documentID, shopID, langID, PrefinishDocumentTypeID)
            If table.Rows.Count = 0 Then
                resultText = "Document " & documentID & " of inventory " & shopID & " was not found."
                Return False
            End If
            Dim row As DataRow = table.Rows(0)
            ' With DocumentTypeHeader "X" and DocumentNumber 42 the number reads X00042; from
            ' 100000 on the padding adds nothing. All columns but DueDate are read as they are.
            header = New Document_Data With {
                .DocumentID = row("DocumentID"), .DocumentShopID = row("ShopID"), .DocumentTypeName = row("DocumentTypeName"),
                .DocumentNumber = row("DocumentTypeHeader") & CInt(row("DocumentNumber")).ToString("00000"), .DocumentStatus = row("DocumentStatus"),
                .DocumentInventoryID = row("InventoryID"), .DocumentDate = row("DocumentDate"), .DocumentRefNumber = row("DocumentRefNumber"), .DocumentNote = row("DocumentNote"),
                .InsertStaffID = row("InsertStaffID"), .UpdateStaffID = row("UpdateStaffID"), .ApproveDocStaffID = row("ApproveStaffID"), .CancelStaffID = row("CancelStaffID")}
            ' A null DueDate leaves the default Date, the same value
            ' PrefinishDocument_SaveDocumentDataIntoDB turns back into null.
            If Not IsDBNull(row("DueDate")) Then header.DueDate = row("DueDate")
            ' Lines come in DocDetailID order; the inner joins leave out a line whose material or
            ' unit row is missing.
            For Each line As DataRow In objDB.List("SELECT d.DocDetailID, m.MaterialCode, m.MaterialName, d.Amount, d.UnitID, u.UnitName FROM docdetail d " &
                                                   "JOIN material m ON m.MaterialID = d.MaterialID JOIN unit u ON u.UnitID = d.UnitID " &
                                                   "WHERE d.DocumentID = @p0 AND d.ShopID = @p1 ORDER BY d.DocDetailID", objCnn, documentID, shopID).Rows
                header.DocDetailList.Add(New DocDetail_Data With {
                    .DocDetailID = line("DocDetailID"), .MaterialCode = line("MaterialCode"), .MaterialName = line("MaterialName"),
                    .Amount = line("Amount"), .UnitID = line("UnitID"), .UnitName = line("UnitName")})
            Next
            Return True
        End Function

        ' Stores the header's fields; a new document becomes working (1).
        Public Function PrefinishDocument_SaveDocumentDataIntoDB(ByVal docData As PrefinishDocument_Data, ByVal documentInventoryID As Integer, ByVal documentDate As Date, ByVal note As String, ByVal invoiceNo As String, ByVal dueDate As Date, ByRef resultText As String) As Boolean
            ' Only the stored row changes: docData keeps its loaded fields, DocumentStatus
            ' included, until it is loaded again. A default dueDate is stored as null, and only
            ' date parts are kept.
            Return ChangeDocument(docData.PrefinishDocument, "InventoryID = @p2, DocumentDate = @p3, DocumentNote = @p4, DocumentRefNumber = @p5, UpdateStaffID = @p6, UpdateDate = NOW(), DocumentStatus = 1, DueDate = @p7",
                                  "DocumentStatus IN (0, 1)", resultText, documentInventoryID, documentDate.Date, note, invoiceNo, staffID, If(dueDate = Nothing, DBNull.Value, CObj(dueDate.Date)))
        End Function

        ' A document dated after today can't be approved yet.
        Public Function Document_CheckValidDateForApproveDocument(ByVal header As Document_Data, ByRef newDocumentDate As Date, ByRef resultText As String) As Boolean
            ' Only the date parts are compared, so a document dated today passes.
            If header.DocumentDate.Date > Today Then
                resultText = "The document is dated after today: it can be approved from " & header.DocumentDate.ToString("yyyy-MM-dd") & " on."
                Return False
            End If
            ' newDocumentDate is set only when the check passes; it keeps the document's own date.
            newDocumentDate = header.DocumentDate
            Return True
        End Function

        Public Function PrefinishDocument_ApproveDocumentData(ByVal docData As PrefinishDocument_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
            ' Only a working (1) document can become approved (2); its date is replaced by the
            ' date part of documentDate.
            Return ChangeDocument(docData.PrefinishDocument, "DocumentStatus = 2, DocumentDate = @p2, ApproveStaffID = @p3, ApproveDate = NOW()", "DocumentStatus = 1", resultText, documentDate.Date, approveStaffID)
        End Function

        Public Function PrefinishDocument_CancelDocument(ByVal docData As PrefinishDocument_Data, ByVal cancelStaffID As Integer, ByRef resultText As String) As Boolean
            ' Any status but 99 can be cancelled, approved documents included; a second cancel
            ' finds no row and fails.
            Return ChangeDocument(docData.PrefinishDocument, "DocumentStatus = 99, CancelStaffID = @p2, CancelDate = NOW()", "DocumentStatus <> 99", resultText, cancelStaffID)
        End Function

        ' Sets the document's fields (values from @p2 on) where its status allows it.
        Private Function ChangeDocument(ByVal header As Document_Data, ByVal fields As String, ByVal statusCondition As String, ByRef resultText As String, ByVal ParamArray values() As Object) As Boolean
            Dim all As New List(Of Object) From {header.DocumentID, header.DocumentShopID}
            all.AddRange(values)
            ' Zero changed rows comes both from a missing document and from a status that fails
            ' statusCondition; the message is the same for both.
            If objDB.sqlExecute("UPDATE document SET " & fields & " WHERE DocumentID = @p0 AND ShopID = @p1 AND " & statusCondition, objCnn, all.ToArray()) = 0 Then
                resultText = "The document can't be changed in its status."
                Return False
            End If
            Return True
        End Function

#End Region

#Region "Materials and lines"

        ' The material with a code; the entry row proposes one unit of it.
        Public Function Material_GetMaterialByCode(ByVal materialCode As String, ByVal header As Document_Data, ByRef listMaterial As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
            ' Every material with the code is appended; listMaterial must not be Nothing, and
            ' entries it already held count toward the result.
            For Each row As DataRow In objDB.List("SELECT MaterialID, MaterialName FROM material WHERE MaterialCode = @p0", objCnn, materialCode).Rows
                listMaterial.Add(New ListMaterialDetail_Data With {.MaterialID = row("MaterialID"), .MaterialName = row("MaterialName"), .AddAmount = 1})
            Next
            If listMaterial.Count = 0 Then resultText = "No material has the code " & materialCode & "."
            Return listMaterial.Count > 0
        End Function

        Public Function GetMaterialUnitNameForAddUpdateDocDetail(ByVal header As Document_Data, ByVal docDetailID As Integer, ByVal materialID As Integer, ByVal onlyDefaultUnit As Boolean, ByVal shopID As Integer) As List(Of MaterialUnitForDocDetail_Data)
            Dim list As New List(Of MaterialUnitForDocDetail_Data)
            ' A False onlyDefaultUnit binds as 0 and lists all units; True keeps only the default
            ' ones. Units come in rising UnitRatio order.
            For Each row As DataRow In objDB.List("SELECT mu.UnitID, u.UnitName, mu.DefaultPrice, mu.IsDefault FROM materialunit mu JOIN unit u ON u.UnitID = mu.UnitID " &
                                                  "WHERE mu.MaterialID = @p0 AND (@p1 = 0 OR mu.IsDefault = 1) ORDER BY mu.UnitRatio", objCnn, materialID, onlyDefaultUnit).Rows
                list.Add(New MaterialUnitForDocDetail_Data With {.UnitLargeID = row("UnitID"), .UnitLargeName = row("UnitName"), .DefaultPrice = row("DefaultPrice"), .IsDefault = row("IsDefault") = 1})
            Next
            Return list
        End Function

        ' Adds a line to a working document, stored when saveIntoDB; indexList is its place in the list.
        Public Function PrefinishDocument_AddMaterialInDocDetail(ByVal docData As PrefinishDocument_Data, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByRef indexList As Integer, ByVal saveIntoDB As Boolean, ByRef resultText As String) As Boolean
            ' NewLine checks status, amount and the material's unit before anything is stored.
            Dim line As DocDetail_Data = NewLine(docData.PrefinishDocument, materialID, amount, unitID, resultText)
            If line Is Nothing Then Return False
            ' Without saveIntoDB the line lives only in the list with DocDetailID 0.
            If saveIntoDB Then
                objDB.sqlExecute("INSERT INTO docdetail (DocumentID, ShopID, MaterialID, UnitID, Amount) VALUES (@p0, @p1, @p2, @p3, @p4)", objCnn,
                                 docData.PrefinishDocument.DocumentID, docData.PrefinishDocument.DocumentShopID, materialID, unitID, amount)
                ' Read on the same connection right after the insert, as LAST_INSERT_ID is per
                ' connection.
                line.DocDetailID = objDB.List("SELECT LAST_INSERT_ID()", objCnn).Rows(0)(0)
            End If
            docData.PrefinishDocument.DocDetailList.Add(line)
            ' The line is appended last, so its index is Count - 1.
            indexList = docData.PrefinishDocument.DocDetailList.Count - 1
            Return True
        End Function

        Public Function PrefinishDocument_UpdateDocDetail(ByVal docData As PrefinishDocument_Data, ByVal indexList As Integer, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByRef resultText As String) As Boolean
            Dim line As DocDetail_Data = NewLine(docData.PrefinishDocument, materialID, amount, unitID, resultText)
            If line Is Nothing Then Return False
            ' The new line keeps the stored ID of the line it replaces; indexList must be within
            ' the list.
            line.DocDetailID = docData.PrefinishDocument.DocDetailList(indexList).DocDetailID
            ' Matched by DocDetailID alone, after NewLine checked the header's status.
            objDB.sqlExecute("UPDATE docdetail SET MaterialID = @p0, UnitID = @p1, Amount = @p2 WHERE DocDetailID = @p3", objCnn, materialID, unitID, amount, line.DocDetailID)
            docData.PrefinishDocument.DocDetailList(indexList) = line
            Return True
        End Function

        Public Function DeleteDocDetail(ByVal docDetailIDs() As Integer, ByVal header As Document_Data, ByRef resultText As String) As Boolean
            ' The status checked is the one held in header, not the stored one.
            If Not IsWorking(header, resultText) Then Return False
            For Each docDetailID As Integer In docDetailIDs
                ' The document and ShopID in the condition keep an ID of another document's line
                ' from deleting anything.
                objDB.sqlExecute("DELETE FROM docdetail WHERE DocDetailID = @p0 AND DocumentID = @p1 AND ShopID = @p2", objCnn, docDetailID, header.DocumentID, header.DocumentShopID)
            Next
            ' Every listed line whose ID is in docDetailIDs is removed, whether or not a row was
            ' deleted; unsaved lines have ID 0.
            header.DocDetailList.RemoveAll(Function(line) Array.IndexOf(docDetailIDs, line.DocDetailID) >= 0)
            Return True
        End Function

        ' A line of a material in one of its units, for a working document; Nothing, with the reason, where it can't be one.
        Private Function NewLine(ByVal header As Document_Data, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByRef resultText As String) As DocDetail_Data
            ' Checks run in this order, and the first failure sets resultText: working status, an
            ' amount above 0, then the material and unit pair.
            If Not IsWorking(header, resultText) Then Return Nothing
            If amount <= 0 Then
                resultText = "The amount must be more than 0."
                Return Nothing
            End If
            Dim table As DataTable = objDB.List("SELECT m.MaterialCode, m.MaterialName, u.UnitName FROM materialunit mu JOIN material m ON m.MaterialID = mu.MaterialID " &
                                                "JOIN unit u ON u.UnitID = mu.UnitID WHERE mu.MaterialID = @p0 AND mu.UnitID = @p1", objCnn, materialID, unitID)
            If table.Rows.Count = 0 Then
                resultText = "Choose a material and one of its units."
                Return Nothing
            End If
            ' DocDetailID is left 0; the callers set it.
            Return New DocDetail_Data With {.MaterialCode = table.Rows(0)("MaterialCode"), .MaterialName = table.Rows(0)("MaterialName"),
                                            .Amount = amount, .UnitID = unitID, .UnitName = table.Rows(0)("UnitName")}
        End Function

        Private Function IsWorking(ByVal header As Document_Data, ByRef resultText As String) As Boolean
            ' Only working (1) documents pass; a new (0) one must first be saved and loaded again.
            If header.DocumentStatus <> 1 Then resultText = "Only the lines of a working document can be changed."
            Return header.DocumentStatus = 1
        End Function

        ' Whether the document's inventory holds enough of each material on it, counted in the material's base unit;
        ' the list gets each material's amount on the document and in stock.
        Public Function PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(ByVal docData As PrefinishDocument_Data, ByRef listMaterial As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
            ' Starts True, so a document with no lines is enough and leaves listMaterial
            ' unchanged.
            Dim enough As Boolean = True
            ' Lines of 3 in a unit of ratio 12 and 5 in ratio 1 for one material sum to 41. The
            ' stock is that of the document's InventoryID, 0 where it has no row.
            For Each row As DataRow In objDB.List("SELECT d.MaterialID, SUM(d.Amount * mu.UnitRatio) AS TransferAmount, IFNULL(s.Amount, 0) AS CurrentAmount FROM docdetail d " &
                                                  "JOIN materialunit mu ON mu.MaterialID = d.MaterialID AND mu.UnitID = d.UnitID " &
                                                  "LEFT JOIN stock s ON s.MaterialID = d.MaterialID AND s.InventoryID = @p2 " &
                                                  "WHERE d.DocumentID = @p0 AND d.ShopID = @p1 GROUP BY d.MaterialID, s.Amount ORDER BY d.MaterialID", objCnn,
                                                  docData.PrefinishDocument.DocumentID, docData.PrefinishDocument.DocumentShopID, docData.PrefinishDocument.DocumentInventoryID).Rows
                Dim material As New MaterialTransferAndCurrentAmount_Data With {.MaterialID = row("MaterialID"), .TransferAmount = row("TransferAmount"), .CurrentAmount = row("CurrentAmount")}
                listMaterial.Add(material)
                ' Equal amounts are enough; the loop goes on after a shortfall so that every
                ' material is listed.
                If material.CurrentAmount < material.TransferAmount Then enough = False
            Next
            Return enough
        End Function

#End Region

    End Class

End Namespace
