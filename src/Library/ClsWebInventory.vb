Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace ClsWebInventory

    ''' <summary>
    ''' One inventory as ShopList reads it: ProductLevelID holds the InventoryID column and
    ''' ProductLevelName holds the InventoryName column.
    ''' </summary>
    Public Class Shop_Data
        Public ProductLevelID As Integer
        Public ProductLevelName As String
    End Class

    ''' <summary>
    ''' Filled by GetPropertyValue; the field stays 0 when the property table has no row.
    ''' </summary>
    Public Class PropertyValue_Data
        Public AllowTranferWhenNoMaterialInStock As Integer
    End Class

    ''' <summary>
    ''' A value and its shown text for a drop-down list; Documents.Status and the DropDownListDate
    ''' lists fill it.
    ''' </summary>
    Public Class ListItem_Data
        Public Value As Integer
        Public Text As String
    End Class

    Public Class DropDownListDate_Data
        Inherits ListItem_Data
    End Class

    ''' <summary>
    ''' Filled by Staffs.StaffInfo from one staff row.
    ''' </summary>
    Public Class Staff_Data
        Public StaffFirstName As String
        Public StaffLastName As String
    End Class

    Public Class Shops

        ' Frees the documents of a type that a staff (0: every staff) holds open.
        Public Shared Sub ClearCurrentStaffAccessDocument(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal documentTypeID As Integer)
            ' The clause @p1 = 0 is true for every row when staffID is 0, so the staff filter
            ' drops out; staffID 7 makes only StaffID = 7 match, so only staff 7's rows of that
            ' type go.
            objDB.sqlExecute("DELETE FROM staffaccessdocument WHERE DocumentTypeID = @p0 AND (@p1 = 0 OR StaffID = @p1)", objCnn, documentTypeID, staffID)
        End Sub

        ' The inventories that a staff role works in.
        Public Shared Function InventoryDefault(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, ByRef listInv As List(Of Shop_Data), ByRef resultText As String) As Boolean
            ' listInv is replaced by a new list, so anything the caller passed in is dropped;
            ' resultText is never set here, and False only means the role has no inventory.
            listInv = ShopList(objDB, objCnn, "SELECT i.InventoryID, i.InventoryName FROM inventory i JOIN staffroleinventory r ON r.InventoryID = i.InventoryID WHERE r.StaffRoleID = @p0 ORDER BY i.InventoryID", staffRoleID)
            Return listInv.Count > 0
        End Function

        Public Shared Function GetPropertyValue(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As PropertyValue_Data
            Dim setting As New PropertyValue_Data
            Dim table As DataTable = objDB.List("SELECT AllowTranferWhenNoMaterialInStock FROM property", objCnn)
            ' Only the first row of property is read; with no row the default from
            ' PropertyValue_Data stays.
            If table.Rows.Count > 0 Then setting.AllowTranferWhenNoMaterialInStock = table.Rows(0)("AllowTranferWhenNoMaterialInStock")
            Return setting
        End Function

        ' The inventories seen from one inventory: head office (1) sees all of them, any other only itself.
        Public Shared Function GetInventoryView(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal inventoryID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' An inventoryID that no row has gives an empty list; the result is sorted by
            ' InventoryID.
            Return ShopList(objDB, objCnn, "SELECT InventoryID, InventoryName FROM inventory WHERE @p0 = 1 OR InventoryID = @p0 ORDER BY InventoryID", inventoryID)
        End Function

        ' The inventories that one inventory may send to: all the others.
        Public Shared Function GetToInventoryView(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal fromInventoryID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' An ID that no row has excludes nothing, so every inventory is listed.
            Return ShopList(objDB, objCnn, "SELECT InventoryID, InventoryName FROM inventory WHERE InventoryID <> @p0 ORDER BY InventoryID", fromInventoryID)
        End Function

        Private Shared Function ShopList(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As List(Of Shop_Data)
            Dim list As New List(Of Shop_Data)
            For Each row As DataRow In objDB.List(sql, objCnn, values).Rows
                list.Add(New Shop_Data With {.ProductLevelID = row("InventoryID"), .ProductLevelName = row("InventoryName")})
            Next
            Return list
        End Function

        ''' <summary>
        ''' Every list here starts with the "--" entry from Empty, so real entries begin at index 1.
        ''' </summary>
        Public Class DropDownListDate

            ''' <summary>
            ''' Read at index m - 1 for month m, so it must hold twelve names in calendar order.
            ''' </summary>
            Private Shared ReadOnly ThaiMonths() As String = {"มกราคม", "กุมภาพันธ์", "มีนาคม", "เมษายน", "พฤษภาคม", "มิถุนายน", "กรกฎาคม", "สิงหาคม", "กันยายน", "ตุลาคม", "พฤศจิกายน", "ธันวาคม"}

            ' "--", then the years from count years before this one to count years after it (Buddhist era in Thai).
            Public Shared Function Year(ByVal langID As Integer, ByVal count As Integer) As List(Of DropDownListDate_Data)
                Dim list As List(Of DropDownListDate_Data) = Empty()
                ' Count 0 gives only the current year, and a negative count makes the loop run no
                ' times, leaving only "--".
                For y As Integer = Now.Year - count To Now.Year + count
                    ' Value is always the Gregorian year from Now.Year; with langID 2 the text is
                    ' 543 more, so year 1000 would show as 1543.
                    list.Add(New DropDownListDate_Data With {.Value = y, .Text = If(langID = 2, y + 543, y)})
                Next
                Return list
            End Function

            Public Shared Function Month(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                Dim list As List(Of DropDownListDate_Data) = Empty()
                For m As Integer = 1 To 12
                    ' Any langID but 2 gets the invariant culture's month names, which are
                    ' English.
                    list.Add(New DropDownListDate_Data With {.Value = m, .Text = If(langID = 2, ThaiMonths(m - 1), Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(m))})
                Next
                Return list
            End Function

            Public Shared Function Day(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                Dim list As List(Of DropDownListDate_Data) = Empty()
                ' Always 31 days, whatever month is chosen; the number is turned into its text.
                For d As Integer = 1 To 31
                    list.Add(New DropDownListDate_Data With {.Value = d, .Text = d})
                Next
                Return list
            End Function

            Private Shared Function Empty() As List(Of DropDownListDate_Data)
                ' Value -1 marks that nothing is chosen.
                Return New List(Of DropDownListDate_Data) From {New DropDownListDate_Data With {.Value = -1, .Text = "--"}}
            End Function

        End Class

    End Class

    Public Class Documents

        ''' <summary>
        ''' Each row is code, English name, Thai name; the codes are the DocumentStatus values that
        ''' POSInventoryPOROModule uses: 0 new, 1 working, 2 approved, 99 cancelled.
        ''' </summary>
        Private Shared ReadOnly StatusNames(,) As String = {{"0", "New", "เอกสารใหม่"}, {"1", "Working", "กำลังดำเนินการ"}, {"2", "Approved", "อนุมัติแล้ว"}, {"99", "Cancelled", "ยกเลิกแล้ว"}}

        ' The document statuses, named in the language.
        Public Shared Function Status(ByVal langID As Integer) As List(Of ListItem_Data)
            Dim list As New List(Of ListItem_Data)
            ' GetUpperBound(0) is 3, so the four rows are listed in table order.
            For i As Integer = 0 To StatusNames.GetUpperBound(0)
                ' Column 2 for langID 2 and column 1 otherwise; the code string becomes the
                ' Integer Value.
                list.Add(New ListItem_Data With {.Value = StatusNames(i, 0), .Text = StatusNames(i, If(langID = 2, 2, 1))})
            Next
            Return list
        End Function

    End Class

    Public Class Staffs

        ''' <summary>
        ''' On failure staff is left as the caller passed it and resultText names the ID; on success
        ''' staff is a new object.
        ''' </summary>
        Public Shared Function StaffInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByRef staff As Staff_Data, ByRef resultText As String) As Boolean
            Dim table As DataTable = objDB.List("SELECT StaffFirstName, StaffLastName FROM staff WHERE StaffID = @p0", objCnn, staffID)
            If table.Rows.Count = 0 Then
                resultText = "No staff " & staffID & "."
                Return False
            End If
            staff = New Staff_Data With {.StaffFirstName = table.Rows(0)("StaffFirstName"), .StaffLastName = table.Rows(0)("StaffLastName")}
            Return True
        End Function

    End Class

End Namespace
