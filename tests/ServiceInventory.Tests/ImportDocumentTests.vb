Imports System.IO
Imports CLRUtility
Imports MySql.Data.MySqlClient
Imports POSInventoryPOROModule
Imports PORO = POSInventoryPOROModule.POSInventoryPOROModule

''' <summary>
''' ImportDocument's public calls and the document module, called in process as a caller calls them.
''' </summary>
Public Class ImportDocumentTests

    ''' <summary>
    ''' xUnit builds a new instance for every test, so the staff, units and unit ratio are seeded
    ''' before each one; Seed uses INSERT IGNORE, so repeating it leaves existing rows as they are.
    ''' </summary>
    Public Sub New()
        Seed()
    End Sub

    <Fact>
    Public Sub AutoCreateReceiveOrderFromTextFile_ImportsEachInvoiceOnceAndLogsTheRest()
        ' The material codes M2101 and M2102 are what the file's material column is matched
        ' against; the vendor row carries ID 2100 and code VEN21, and the test expects VendorID
        ' 2100 on documents for lines naming VEN21.
        NewMaterial(2101, "M2101")
        NewMaterial(2102, "M2102")
        Sql("INSERT INTO vendors VALUES (2100, 5, 21, 'VEN21', 'Vendor 21', '', '')")
        Dim file As String = Path.GetTempFileName()
        ' Five data lines follow a header, with one blank line that the import passes over: two
        ' lines of INV-21A, one good INV-21B, INV-21C with a material no row has, and INV-21D with
        ' a vendor code no row has. The first line's M2101-RED is expected to land on material
        ' 2101.
        IO.File.WriteAllLines(file, {
            "no|po|po date|invoice|invoice date|material|qty|net|vat type|vendor|vendor name",
            "1|PO-A|2026-12-01|INV-21A|2026-12-02|M2101-RED|4|100|2|VEN21|Vendor 21",
            "2|PO-A|2026-12-01|INV-21A|2026-12-02|M2102|10|50|1|VEN21|Vendor 21",
            "",
            "3|PO-B|2026-12-01|INV-21B|2026-12-03|M2101|2|20|0|VEN21|Vendor 21",
            "4|PO-C|2026-12-01|INV-21C|2026-12-03|UNKNOWN|1|10|0|VEN21|Vendor 21",
            "5|PO-D|2026-12-01|INV-21D|2026-12-03|M2102|1|10|0|NOBODY|Nobody"})
        Using cnn As MySqlConnection = Db.EstablishConnection()
            ' The same file is imported twice under two batch numbers, so the second batch shows
            ' how an invoice that was already imported gets logged.
            ImportDocument.AutoCreateReceiveOrderFromTextFile(Db, cnn, "batch-21-1", "import_receive", file, "invoices.txt", 21, 1, True)
            ImportDocument.AutoCreateReceiveOrderFromTextFile(Db, cnn, "batch-21-2", "import_receive", file, "invoices.txt", 21, 1, True)
        End Using
        IO.File.Delete(file)

        ' Every invoice gets one log row per batch, failed ones included. The test expects status
        ' 2 for the two imported invoices, 11 for the unknown material and 22 for the unknown
        ' vendor.
        Dim log As DataTable = Sql("SELECT invoice_no, doc_status, documentid, amount FROM log_receivedocument WHERE batch_no = 'batch-21-1' ORDER BY invoice_no")
        Assert.Equal({"INV-21A:2", "INV-21B:2", "INV-21C:11", "INV-21D:22"},
                     log.Rows.Cast(Of DataRow).Select(Function(r) r("invoice_no") & ":" & r("doc_status")).ToArray())
        ' The log amount of INV-21A is the sum of its two net values: 100 + 50 = 150.
        Assert.Equal(150D, CDec(log.Rows(0)("amount")))
        Dim again As DataTable = Sql("SELECT doc_status, documentid FROM log_receivedocument WHERE batch_no = 'batch-21-2' ORDER BY invoice_no")
        ' In the second batch INV-21A is logged with 33 and points at the document made by the
        ' first batch, so no second document is made for it.
        Assert.Equal(33, CInt(again.Rows(0)("doc_status")))
        Assert.Equal(CInt(log.Rows(0)("documentid")), CInt(again.Rows(0)("documentid")))

        Dim doc As DataRow = Sql("SELECT * FROM Document WHERE DocumentID = @p0 AND ShopID = 21", log.Rows(0)("documentid")).Rows(0)
        ' Type 39 is the type that NewMaterial gives a unit setting for, and ToInvID is the 21
        ' passed to the import as the shop.
        Assert.Equal({39, 2, 21, 2100}, {doc("DocumentTypeID"), doc("DocumentStatus"), doc("ToInvID"), doc("VendorID")}.Select(Function(v) CInt(v)).ToArray())
        Assert.Equal("INV-21A", doc("InvoiceRef"))
        Assert.False(IsDBNull(doc("DocumentNumber")))
        Dim lines As DataTable = Sql("SELECT ProductID, ProductAmount, ProductPricePerUnit, ProductTax, ProductNetPrice, UnitID, UnitSmallAmount" &
                                     " FROM DocDetail WHERE DocumentID = @p0 AND ShopID = 21 ORDER BY DocDetailID", doc("DocumentID"))
        ' Vat type 2 folds the tax into the unit price: 100 net over 4 is 25, plus 7% gives 26.75,
        ' and the tax is 7% of 100. The unit is the large unit of 12 pieces, taken from the
        ' material's setting for type 39.
        Assert.Equal({2101D, 4D, 26.75D, 7D, 100D, LargeUnit, SmallUnitsInLargeUnit}, lines.Rows(0).ItemArray.Select(Function(v) CDec(v)).ToArray())
        ' Vat type 1 keeps the unit price without tax (50 / 10 = 5) but still charges 7% of 50,
        ' which is 3.5.
        Assert.Equal({2102D, 10D, 5D, 3.5D, 50D, LargeUnit, SmallUnitsInLargeUnit}, lines.Rows(1).ItemArray.Select(Function(v) CDec(v)).ToArray())
        ' Vat type 0, used on INV-21B, charges no tax.
        Assert.Equal(0D, CDec(Sql("SELECT ProductTax FROM DocDetail WHERE DocumentID = @p0 AND ShopID = 21", log.Rows(1)("documentid")).Rows(0)(0)))
        ' Stock is counted in pieces. The 4 boxes from INV-21A and the 2 from INV-21B make 6 × 12
        ' = 72, which shows that the second import added nothing.
        Assert.Equal(CDec((4 + 2) * SmallUnitsInLargeUnit), Stock(2101, 21))
    End Sub

    <Fact>
    Public Sub AutoCreateReceiveOrderFromTextFile_ImportsNothingThatFails()
        NewMaterial(2801, "M2801")
        Dim header As String = "no|po|po date|invoice|invoice date|material|qty|net|vat type|vendor|vendor name"
        Dim file As String = Path.GetTempFileName()
        ' Both imports share one connection, and the file is rewritten between them.
        Using cnn As MySqlConnection = Db.EstablishConnection()
            ' A line that does not read stops the whole file.
            IO.File.WriteAllLines(file, {header, "1|PO-E|2026-12-01|INV-28A|2026-12-02|M2801|4|100|2|V28|Vendor 28",
                                         "2|PO-E|2026-12-01|INV-28B|2026-12-02|M2801|0|100|2|V28|Vendor 28"})
            ' The second line's quantity of 0 makes the call throw. The log check further down
            ' expects that not even the good first line was logged.
            Assert.ThrowsAny(Of Exception)(Sub() ImportDocument.AutoCreateReceiveOrderFromTextFile(Db, cnn, "batch-28-1", "import_receive", file, "invoices.txt", 28, 1, False))
            ' A document that cannot be saved, as when the counter gives an ID in use, is not imported.
            CreateApproved(28, Today, 0)
            ' The arguments are evaluated first, so a second approved document is created, say
            ' with ID 7, and only then is the counter set to 6. The import's next ID is then 7,
            ' which is already taken.
            ImportDocument.UpdateNextMaxDocumentIDInMaxDocumentID(Db, cnn, Nothing, CreateApproved(28, Today, 0) - 1, 28, 0)
            IO.File.WriteAllLines(file, {header, "1|PO-E|2026-12-01|INV-28C|2026-12-02|M2801|4|100|2|V28|Vendor 28"})
            ImportDocument.AutoCreateReceiveOrderFromTextFile(Db, cnn, "batch-28-2", "import_receive", file, "invoices.txt", 28, 1, False)
        End Using
        IO.File.Delete(file)

        ' The failed file left no log rows at all.
        Assert.Equal(0, Sql("SELECT * FROM log_receivedocument WHERE batch_no = 'batch-28-1'").Rows.Count)
        ' The invoice that could not be saved is still logged, but with a null status, and no
        ' Document row holds any INV-28 invoice.
        Assert.True(IsDBNull(Sql("SELECT doc_status FROM log_receivedocument WHERE batch_no = 'batch-28-2'").Rows(0)(0)))
        Assert.Equal(0, Sql("SELECT * FROM Document WHERE InvoiceRef LIKE 'INV-28%'").Rows.Count)
    End Sub

    <Fact>
    Public Sub AddDocDetailForRODocument_TakesTheSmallUnitAndTheDiscount()
        NewMaterial(2201, "M2201")
        Using cnn As MySqlConnection = Db.EstablishConnection()
            Dim poModule As New PORO(Db, cnn, 1, 22, 2)
            ' docData starts as Nothing and is filled in by NewPODirectRODocument, which reports
            ' problems through msg.
            Dim docData As Document_Data = Nothing
            Dim msg As String = ""
            Assert.True(poModule.NewPODirectRODocument(PORO.DocumentTypeDirectReceiveOrder, 22, docData, msg))
            Assert.True(poModule.SaveDirectRODocumentDataIntoDB(docData, 22, Today, 0, 0, 0, "note", "INV-22", msg), msg)
            ' Three pieces are added in the small unit, so stock further down grows by 3 rather
            ' than by 3 × 12.
            Assert.True(poModule.AddDocDetailForRODocument(docData, 2201, 3, SmallUnit, 10, 10, 1, 1, msg), msg)
            Assert.True(poModule.ApprovePODocumentData(docData, msg), msg)
            ' The net of 26 is 4 below three pieces at 10. The VAT of 1.82 is 7% of 26, and the
            ' grand total is 26 + 1.82 = 27.82.
            Assert.Equal({26D, 1.82D, 27.82D}, {docData.DocSummary.NetPrice, docData.DocSummary.TotalVAT, docData.DocSummary.GrandTotal})
            ' Approval through the module stores status 2 on the Document row.
            Assert.Equal(2, CInt(Sql("SELECT DocumentStatus FROM Document WHERE DocumentID = @p0 AND ShopID = 22", docData.DocumentID).Rows(0)(0)))
        End Using
        Assert.Equal(3D, Stock(2201, 22))
    End Sub

    <Fact>
    Public Sub CreateAndApproveNewDocument_NumbersEachMonthFromOne()
        ' The month before today keeps its own count, so its first document is numbered 1 again.
        Dim lastMonth As Date = Today.AddMonths(-1)
        Dim first As Integer = CreateApproved(23, Today, 0)
        Dim second As Integer = CreateApproved(23, Today, 0)
        Dim other As Integer = CreateApproved(23, lastMonth, 0)
        Dim numbers As DataTable = Sql("SELECT DocumentID, DocumentNumber, DocumentMonth, DocumentStatus, ApproveBy FROM Document WHERE ShopID = 23 ORDER BY DocumentID")
        ' Each row is joined as ID:number:month:status:approver. The two documents of this month
        ' get numbers 1 and 2, and the older month's document gets 1; all carry status 2 and
        ' approver 1.
        Assert.Equal({first & ":1:" & Today.Month & ":2:1", second & ":2:" & Today.Month & ":2:1", other & ":1:" & lastMonth.Month & ":2:1"},
                     numbers.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)).ToArray())
        ' CreateApproved's two detail strings are stored as two rows.
        Assert.Equal(2, Sql("SELECT * FROM DocDetail WHERE DocumentID = @p0 AND ShopID = 23", first).Rows.Count)
    End Sub

    <Fact>
    Public Sub DocumentIDs_KeepHeadOfficeAndBranchRanges()
        ' Head-office IDs for shop 24 start at 500000, and branch IDs for shop 25 start at 1.
        ' These absolute values hold only while no other test adds documents to these shops.
        Assert.Equal(500000, CreateApproved(24, Today, 0))
        Assert.Equal(500001, CreateApproved(24, Today, 0))
        Assert.Equal(1, CreateApproved(25, Today, 1))
        ' A counter of the other side is rebuilt from the documents of the adding side.
        Assert.Equal(500000, CreateApproved(25, Today, 0))
        Assert.Equal(2, CreateApproved(25, Today, 1))
        ' Shop 1 counts on whichever side adds.
        Dim shopOne As Integer = CreateApproved(1, Today, 0)
        ' For shop 1, the branch side follows on from the head-office number instead of keeping
        ' its own range.
        Assert.Equal(shopOne + 1, CreateApproved(1, Today, 1))
    End Sub

    <Fact>
    Public Sub ApproveDocument_AndAMovedCounter()
        ' Status 1 leaves the document waiting, so ApproveDocument has something to approve; it
        ' answers 1, and the row ends at status 2.
        Dim docId As Integer = NewDocument(26, PORO.DocumentTypeReceiveOrderFromPO, 1, 0, 26, 0, Today, 2601, 1)
        Using cnn As MySqlConnection = Db.EstablishConnection()
            Assert.Equal(1, ImportDocument.ApproveDocument(Db, cnn, Nothing, docId, 26, Utilitys.FormatDateTime(Now), 1))
            ' Setting the head-office counter of shop 26 to 600000 makes the next head-office
            ' document 600001.
            ImportDocument.UpdateNextMaxDocumentIDInMaxDocumentID(Db, cnn, Nothing, 600000, 26, 0)
        End Using
        Assert.Equal(2, CInt(Sql("SELECT DocumentStatus FROM Document WHERE DocumentID = @p0 AND ShopID = 26", docId).Rows(0)(0)))
        Assert.Equal(600001, CreateApproved(26, Today, 0))
    End Sub

    <Fact>
    Public Sub GenXMLFormat_WritesAPurchaseOrderThatReadsBack()
        NewMaterial(2701, "M2701")
        ' One purchase order with two lines of the same material, 3 pieces and 4 pieces.
        Dim docId As Integer = NewDocument(27, PORO.DocumentTypePurchaseOrder, 1, 0, 27, 0, Today, 2701, 3, 2701, 4)
        Dim service As New ServiceInventory
        ' genXMLFormat reads through the connection that the service's web methods open.
        service.CheckPermision(19, StaffCode, StaffPassword)
        Dim file As String = Path.GetTempFileName()
        Using cnn As MySqlConnection = Db.EstablishConnection()
            Dim doc As Document_Data = LoadDocument(New PORO(Db, cnn, 1, 27, 2), docId, 27)
            ' S027 is passed as the shop code for the file, and the XML is written to disk so that
            ' it can be read back through convertXMLFileToDataset.
            IO.File.WriteAllText(file, service.genXMLFormat(doc, "S027"))
            Dim order As DataSet = service.convertXMLFileToDataset(file)
            Assert.Equal(doc.DocumentNumber, order.Tables("po_header").Rows(0)("document_number"))
            ' Quantities come back as text with two decimals, and the product code is the supplier
            ' code that NewMaterial stores, SUP- plus the material code.
            Assert.Equal({"3.00", "4.00"}, order.Tables("po_item").Rows.Cast(Of DataRow).Select(Function(r) r("product_qty").ToString).ToArray())
            Assert.Equal("SUP-M2701", order.Tables("po_item").Rows(0)("product_code"))
        End Using
        IO.File.Delete(file)
    End Sub

    ''' <summary>
    ''' An approved document with two lines, added at head office (0) or at a branch (1).
    ''' </summary>
    Private Shared Function CreateApproved(ByVal shopId As Integer, ByVal docDate As Date, ByVal headOrBranch As Integer) As Integer
        ' Each call opens its own connection and closes it before returning the new ID.
        Using cnn As MySqlConnection = Db.EstablishConnection()
            Dim docId As Integer
            ' docId is filled in by CreateAndApproveNewDocument. Status 2 makes the document
            ' approved from the start, and the last argument picks head office (0) or branch (1).
            ImportDocument.CreateAndApproveNewDocument(Db, cnn, Nothing, docId, shopId, 0, 0, 0, shopId, shopId, 0, PORO.DocumentTypeDirectReceiveOrder,
                                                       2, docDate, 0, 0, 0, 0, "", "", Utilitys.FormatDateTime(Now), 1, Utilitys.FormatDateTime(Now), 1, headOrBranch)
            ' Two detail strings, for products 1 and 2 with one piece each, are joined with a
            ' comma and inserted in one call.
            ImportDocument.InsertGroupOfDocumentDetail(Db, cnn, Nothing,
                ImportDocument.StringForAddNewDocumentDetail(docId, shopId, 1, 1, 1, 0, 0, 1, 0, 1, 0, 0, 1, 1, "piece", 1, 1, 0, 0, 0, 0, 0) & "," &
                ImportDocument.StringForAddNewDocumentDetail(docId, shopId, 2, 2, 1, 0, 0, 1, 0, 1, 0, 0, 1, 1, "piece", 1, 1, 0, 0, 0, 0, 0), False)
            Return docId
        End Using
    End Function

End Class
