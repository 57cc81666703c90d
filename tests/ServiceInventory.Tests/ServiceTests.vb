Imports System.IO
Imports System.Text
Imports PORO = POSInventoryPOROModule.POSInventoryPOROModule

''' <summary>
''' The web methods, called on the running service with JSON as a caller calls them.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' This is the answer the service gives when asked to approve a document that is no longer
    ''' waiting, as the repeat approval of a received order expects.
    ''' </summary>
    Private Const NotWorking As String = "เอกสารนี้ไม่อยู่ในสถานะรออนุมัติ"

    ''' <summary>
    ''' Seed runs before each test because xUnit makes a new instance for every test.
    ''' </summary>
    Public Sub New()
        Seed()
    End Sub

    <Fact>
    Public Sub Hellword_Answers()
        ' An empty dictionary serializes to an empty JSON object, which is the body for a method
        ' without arguments.
        Assert.Equal("Hellword", CallService("Hellword", New Dictionary(Of String, Object)))
    End Sub

    <Fact>
    Public Sub CheckPermision_NeedsTheRightPassword()
        ' Permission 19 is one of the two that Seed grants the staff's role, and the anonymous
        ' object's property names become the JSON argument names.
        Dim allowed = CallForResult("CheckPermision", New With {.permissionId = 19, .userName = StaffCode, .password = StaffPassword})
        Assert.True(allowed.Status)
        Dim refused = CallForResult("CheckPermision", New With {.permissionId = 19, .userName = StaffCode, .password = "wrong"})
        Assert.False(refused.Status)
        ' A wrong password gives Status false together with this fixed text.
        Assert.Equal("ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง.", refused.ResultText)
    End Sub

    <Fact>
    Public Sub ApproveDocumentByStaff_WritesEachVendorsOrderFileAndLog()
        ' This eight-character suffix differs on each run and is added to the three vendor codes.
        Dim run As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Shop 2's code S002 and short code ST02, and the LOC value 4321, reappear in the written
        ' files checked below.
        Sql("INSERT INTO productlevel VALUES (2, 'S002', 'Shop Two', 'ST02')")
        Sql("INSERT INTO ProgramPropertyValue VALUES (3, 17, 1, 'LOC=4321,ZONE=1')")
        Sql("INSERT INTO companyinfo (ShopID, CompanyName, CompanyAddress1) VALUES (2, 'Company', 'Road 9')")
        Sql("INSERT INTO vendors VALUES (161, 0, 0, @p0, 'Vendor 161', '', ''), (59, 0, 0, @p1, 'ผู้ขาย 59', 'ถนน 1', 'เขต 2')," &
            " (700, 0, 0, @p2, 'Vendor 700', '', '')", "A" & run, "B" & run, "C" & run)
        NewMaterial(2001, "M2001")
        Dim dueDate As Date = Today.AddDays(3)
        ' Each vendor's order is expected in its own file layout, checked case by case below; all
        ' three orders are for five pieces of material 2001.
        For Each vendorId As Integer In {161, 59, 700}
            Dim docId As Integer = NewDocument(2, PORO.DocumentTypePurchaseOrder, 1, vendorId, 2, 0, Today, 2001, 5)
            ' The due date is sent as separate day, month, year, hour and minute values, and the
            ' next assertions expect dueDate plus 9.5 hours, that is 09:30.
            Dim result = CallAsStaff("ApproveDocumentByStaff", docId, 2, New Dictionary(Of String, Object) From {
                {"doc_day", dueDate.Day}, {"doc_month", dueDate.Month}, {"doc_year", dueDate.Year}, {"doc_hour", 9}, {"doc_minute", 30},
                {"doc_note", "deliver early"}, {"doc_invoice", "PO-INV-" & vendorId}})
            Assert.True(result.Status, result.ResultText)
            Dim doc As DataRow = Sql("SELECT * FROM Document WHERE DocumentID = @p0 AND ShopID = 2", docId).Rows(0)
            Assert.Equal(2, CInt(doc("DocumentStatus")))
            Assert.Equal(dueDate.AddHours(9.5), CDate(doc("DueDate")))
            ' The log's document number is the four-digit year, the two-digit month, a slash and a
            ' four-digit number, so month 3 with number 7 ends in 03/0007.
            Dim number As String = Format(doc("DocumentYear"), "0000") & Format(doc("DocumentMonth"), "00") & "/" & Format(doc("DocumentNumber"), "0000")

            Dim log As DataRow = Sql("SELECT * FROM purchasedocument_log WHERE documentid = @p0 AND shopid = 2", docId).Rows(0)
            ' A log status of 0 is what each written order is expected to carry.
            Assert.Equal(0, CInt(log("log_status")))
            Assert.Equal(number, log("document_number"))
            Dim folder As String = log("file_location")
            Dim head As String = Path.Combine(folder, log("file_head"))
            Select Case vendorId
                Case 161
                    Assert.EndsWith(".reg", head)
                    ' The head file starts with the LOC value and with ST02 right-aligned to six
                    ' characters, each in quotes.
                    Assert.StartsWith("""4321"",""  ST02"",0000001,", File.ReadAllText(head))
                    ' The due date is written as yyyyMMdd with the invariant culture, followed by
                    ' a slash and the note.
                    Assert.Contains(dueDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "/deliver early", File.ReadAllText(head))
                    ' The detail file holds one line, with the supplier code right-aligned to
                    ' sixteen characters and the quantity 5.
                    Assert.Equal("""4321"",""  ST02"",0000001,""       SUP-M2001"",,,"" CS"",,5,,,,,," & vbNewLine,
                                 File.ReadAllText(Path.Combine(folder, log("file_details"))))
                Case 59
                    ' The file is read with code page 874 so that the vendor's and the material's
                    ' Thai names compare as written.
                    Dim lines As String() = File.ReadAllLines(head, Encoding.GetEncoding(874))
                    ' The header record carries the shop code S002 and the last four characters of
                    ' the document number.
                    Assert.StartsWith("HDRINFS002PO" & Strings.Right(number, 4), lines(0))
                    Assert.Contains("ผู้ขาย 59", lines(0))
                    Assert.StartsWith("LINDTL001", lines(1))
                    Assert.Contains("ENวัตถุดิบ M2001", lines(1))
                Case Else
                    Dim lines As String() = File.ReadAllLines(head)
                    Assert.StartsWith("HS002", lines(0))
                    Assert.Contains(number, lines(0))
                    ' The detail line starts with D, a three-digit line number and the supplier
                    ' code.
                    Assert.StartsWith("D001SUP-M2001", lines(1))
            End Select
            ' The folder is removed after each vendor so that one order's files never reach the
            ' next vendor's checks.
            Directory.Delete(folder, True)
        Next
    End Sub

    <Fact>
    Public Sub ApproveRODocumentByStaff_SavesTheInvoiceAndRefusesOneDatedAhead()
        NewMaterial(3001, "M3001")
        Dim docId As Integer = NewDocument(3, PORO.DocumentTypeReceiveOrderFromPO, 1, 0, 3, 0, Today, 3001, 4)
        ' An invoice dated tomorrow is refused, and the answer names the InvoiceDate field.
        Dim ahead = CallAsStaff("ApproveRODocumentByStaff", docId, 3, Invoice(Today.AddDays(1)))
        Assert.False(ahead.Status)
        Assert.Contains("InvoiceDate", ahead.ResultText)

        ' The same document, now with today's date, is approved and its invoice fields are saved.
        Dim approved = CallAsStaff("ApproveRODocumentByStaff", docId, 3, Invoice(Today))
        Assert.True(approved.Status, approved.ResultText)
        Dim doc As DataRow = Sql("SELECT * FROM Document WHERE DocumentID = @p0 AND ShopID = 3", docId).Rows(0)
        Assert.Equal(2, CInt(doc("DocumentStatus")))
        Assert.Equal(1, CInt(doc("ApproveBy")))
        Assert.Equal("RO-INV-3", doc("InvoiceRef"))
        Assert.Equal(Today, CDate(doc("InvoiceDate")))
        ' The amounts are sent as strings, so "100.50" is stored as 100.5.
        Assert.Equal(100.5D, CDec(doc("InvoiceAmountBeforeVAT")))
        Assert.Equal(7.04D, CDec(doc("InvoiceVAT")))
    End Sub

    ''' <summary>
    ''' The invoice reference and amounts are fixed, and only the date varies between calls.
    ''' </summary>
    Private Shared Function Invoice(ByVal invoiceDate As Date) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"doc_day", invoiceDate.Day}, {"doc_month", invoiceDate.Month}, {"doc_year", invoiceDate.Year},
            {"doc_invoiceref", "RO-INV-3"}, {"doc_invoicebeforevat", "100.50"}, {"doc_invoicevat", "7.04"}}
    End Function

    <Fact>
    Public Sub ApproveROFromPODocumentByStaff_AddsStockOnceAndNotForADocumentDatedAhead()
        NewMaterial(4001, "M4001")
        Dim docId As Integer = NewDocument(4, PORO.DocumentTypeReceiveOrderFromPO, 1, 0, 4, 0, Today, 4001, 8)
        ' A document left at status 1 counts for nothing in stock until it is approved.
        Assert.Equal(0D, Stock(4001, 4))
        Dim approved = CallAsStaff("ApproveROFromPODocumentByStaff", docId, 4)
        Assert.True(approved.Status, approved.ResultText)
        Assert.Equal(8D, Stock(4001, 4))

        ' A second approval of the same document is refused, and the stock check at the end shows
        ' it still at 8.
        Dim again = CallAsStaff("ApproveROFromPODocumentByStaff", docId, 4)
        Assert.False(again.Status)
        Assert.Equal(NotWorking, again.ResultText)

        ' A new document dated tomorrow, with three pieces, is refused.
        Dim ahead = CallAsStaff("ApproveROFromPODocumentByStaff", NewDocument(4, PORO.DocumentTypeReceiveOrderFromPO, 1, 0, 4, 0, Today.AddDays(1), 4001, 3), 4)
        Assert.False(ahead.Status)
        Assert.Equal("วันที่เอกสารเกินวันที่ปัจจุบัน ไม่สามารถอนุมัติเอกสารได้", ahead.ResultText)
        Assert.Equal(8D, Stock(4001, 4))
    End Sub

    <Fact>
    Public Sub TransferApprovals_RefuseShortStock_UnlessTheSettingOrType102Allows()
        NewMaterial(5001, "M5001")
        ' The property table is left with one row whose setting is 1, under which a short transfer
        ' is refused.
        Sql("DELETE FROM property")
        Sql("INSERT INTO property VALUES (1)")
        ' This is a transfer of 5 pieces from inventory 5 to inventory 6 while inventory 5 holds
        ' none.
        Dim transferId As Integer = NewDocument(5, PORO.DocumentTypeTransfer, 1, 0, 6, 5, Today, 5001, 5)
        Dim refused = CallAsStaff("ApproveTransferDocumentByStaff", transferId, 5)
        Assert.False(refused.Status)
        ' The two methods refuse with different Action values, 0 and 1.
        Assert.Equal(0, refused.Action)
        Dim refusedOut = CallAsStaff("ApproveTransferOutDocumentByStaff", transferId, 5)
        Assert.False(refusedOut.Status)
        Assert.Equal(1, refusedOut.Action)

        ' The without-stock type is approved anyway, taking stock from 0 to -5.
        Dim withoutStock = CallAsStaff("ApproveTransferDocumentByStaff", NewDocument(5, PORO.DocumentTypeTransferWithoutStock, 1, 0, 6, 5, Today, 5001, 5), 5)
        Assert.True(withoutStock.Status, withoutStock.ResultText)
        Assert.Equal(-5D, Stock(5001, 5))

        ' An already approved receipt of 20 brings inventory 5 to 15, so the first transfer can
        ' now go out: 15 - 5 = 10.
        NewDocument(5, PORO.DocumentTypeReceiveOrderFromPO, 2, 0, 5, 0, Today, 5001, 20)
        Dim approved = CallAsStaff("ApproveTransferOutDocumentByStaff", transferId, 5)
        Assert.True(approved.Status, approved.ResultText)
        Assert.Equal(10D, Stock(5001, 5))

        ' With the setting at 2, a transfer of 50 against 10 pieces goes through and leaves -40.
        Sql("UPDATE property SET AllowTranferWhenNoMaterialInStock = 2")
        Dim allowed = CallAsStaff("ApproveTransferDocumentByStaff", NewDocument(5, PORO.DocumentTypeTransfer, 1, 0, 6, 5, Today, 5001, 50), 5)
        Assert.True(allowed.Status, allowed.ResultText)
        Assert.Equal(-40D, Stock(5001, 5))
    End Sub

    <Fact>
    Public Sub ApproveROFromTransferDocumentByStaff_AddsStock()
        NewMaterial(6001, "M6001")
        ' A received order from a transfer, into inventory 6 from inventory 5, adds its 7 pieces
        ' to inventory 6.
        Dim docId As Integer = NewDocument(6, PORO.DocumentTypeReceiveOrderFromTransfer, 1, 0, 6, 5, Today, 6001, 7)
        Dim approved = CallAsStaff("ApproveROFromTransferDocumentByStaff", docId, 6)
        Assert.True(approved.Status, approved.ResultText)
        Assert.Equal(7D, Stock(6001, 6))
    End Sub

    <Fact>
    Public Sub CancelDocumentByStaff_TakesTheDocumentOutOfStockOnce()
        NewMaterial(7001, "M7001")
        ' Status 2 makes the document count in stock at once, 6 pieces, before it is cancelled.
        Dim docId As Integer = NewDocument(7, PORO.DocumentTypeReceiveOrderFromPO, 2, 0, 7, 0, Today, 7001, 6)
        Assert.Equal(6D, Stock(7001, 7))
        Dim cancelled = CallAsStaff("CancelDocumentByStaff", docId, 7)
        Assert.True(cancelled.Status, cancelled.ResultText)
        Assert.Equal(0D, Stock(7001, 7))
        ' CancelBy records staff 1, the StaffID that CallAsStaff sends.
        Assert.Equal(1, CInt(Sql("SELECT CancelBy FROM Document WHERE DocumentID = @p0 AND ShopID = 7", docId).Rows(0)(0)))

        ' A second cancel of the same document is refused with a fixed text.
        Dim again = CallAsStaff("CancelDocumentByStaff", docId, 7)
        Assert.False(again.Status)
        Assert.Equal("เอกสารนี้ถูกยกเลิกไปแล้ว", again.ResultText)
    End Sub

End Class
