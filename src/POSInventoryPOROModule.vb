Imports CLRUtility
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSInventoryPOROModule

    ''' <summary>
    ''' A document's header with its lines and their totals.
    ''' </summary>
    Public Class Document_Data
        ''' <summary>
        ''' DocumentID and DocumentShopID together are the document's key. Every query and update in
        ''' POSInventoryPOROModule filters on both.
        ''' </summary>
        Public Property DocumentID As Integer
        Public Property DocumentShopID As Integer
        Public Property DocumentType As Integer
        ''' <summary>
        ''' The number as shown: year and month, "/", then the per-month number, for example 202612/0001.
        ''' </summary>
        Public Property DocumentNumber As String = ""
        ''' <summary>
        ''' When loaded, a NULL date column becomes Nothing, which for Date is the default value,
        ''' through AsDate.
        ''' </summary>
        Public Property DocumentDate As Date
        Public Property DueDate As Date
        Public Property InsertDate As Date
        Public Property ApproveDate As Date
        Public Property ApproveDocStaffID As Integer
        ''' <summary>
        ''' The inventory the document takes into (ToInvID).
        ''' </summary>
        Public Property DocumentInventoryID As Integer
        Public Property TermOfPayment As Integer
        Public Property CreditDay As Integer
        Public Property VendorID As Integer
        Public Property VendorGroupID As Integer
        Public Property VendorGroupShopID As Integer
        Public Property DocumentNote As String = ""
        ''' <summary>
        ''' Starts empty. Summarize rebuilds DocSummary from this list, so the list and the totals
        ''' stay in step only if lines are added through the module.
        ''' </summary>
        Public Property DocDetailList As New List(Of DocDetail_Data)
        Public Property DocSummary As New DocSummary_Data
    End Class

    Public Class DocDetail_Data
        Public Property SupplierMaterialCode As String
        Public Property MaterialName As String
        ''' <summary>
        ''' Amount is in the line's own unit, which is the large unit when a unit ratio was found,
        ''' and not in small units.
        ''' </summary>
        Public Property Amount As Decimal
        Public Property UnitName As String
        Public Property PricePerUnit As Decimal
        Public Property MaterialDiscount As Decimal
        Public Property MaterialVATType As Integer
        ''' <summary>
        ''' MaterialNetPrice is after the discount. For VAT type 2 it also has the VAT taken out.
        ''' </summary>
        Public Property MaterialNetPrice As Decimal
        Public Property MaterialVAT As Decimal
    End Class

    ''' <summary>
    ''' Totals of a document's lines: SubTotal before discount, NetPrice after it, GrandTotal with VAT.
    ''' </summary>
    Public Class DocSummary_Data
        Public Property SubTotal As Decimal
        Public Property Discount As Decimal
        Public Property NetPrice As Decimal
        Public Property TotalVAT As Decimal
        Public Property GrandTotal As Decimal
    End Class

    ''' <summary>
    ''' One line of a transfer: what it takes of a material and what its source inventory holds, in
    ''' small units.
    ''' </summary>
    Public Class MaterialTransferAndCurrentAmount_Data
        Public Property MaterialID As Integer
        ''' <summary>
        ''' Both amounts are quantity times UnitSmallAmount, so lines entered in different units
        ''' compare on one scale.
        ''' </summary>
        Public Property TransferAmount As Decimal
        Public Property CurrentAmount As Decimal
    End Class

    ''' <summary>
    ''' Loads, saves, approves and cancels purchase orders, receive orders and transfers. Stock is not
    ''' kept in a table: it is counted from the lines of approved documents.
    ''' </summary>
    Public Class POSInventoryPOROModule

        ''' <summary>
        ''' UpdateWorkingDocument changes only status 1 rows. The stock query counts only status 2
        ''' rows, so status 99 and unapproved rows never affect stock.
        ''' </summary>
        Public Const DocumentStatusWorking As Integer = 1
        Public Const DocumentStatusApproved As Integer = 2
        Public Const DocumentStatusCancelled As Integer = 99

        ''' <summary>
        ''' In the stock query, types 2, 4 and 39 add to their ToInvID, and types 3 and 102 take
        ''' from their FromInvID. Type 1 is never counted.
        ''' </summary>
        Public Const DocumentTypePurchaseOrder As Integer = 1
        Public Const DocumentTypeReceiveOrderFromPO As Integer = 2
        Public Const DocumentTypeTransfer As Integer = 3
        Public Const DocumentTypeReceiveOrderFromTransfer As Integer = 4
        Public Const DocumentTypeDirectReceiveOrder As Integer = 39
        Public Const DocumentTypeTransferWithoutStock As Integer = 102

        ' Documents made here take their IDs from the head office range of ImportDocument's numbering.
        Private Const AddAtHeadOffice As Integer = 0

        ''' <summary>
        ''' Every statement runs on this one shared connection. Only the insert in
        ''' SaveDirectRODocumentDataIntoDB runs inside a transaction.
        ''' </summary>
        Private objDB As CDBUtil
        Private objCnn As MySqlConnection
        ''' <summary>
        ''' Used by the one-argument ApprovePODocumentData and as the inserting staff in
        ''' SaveDirectRODocumentDataIntoDB. The other approvals and CancelDocument take their staff
        ''' ID as an argument.
        ''' </summary>
        Private staffId As Integer

        ''' <summary>
        ''' inventoryId and langId are not read: each document names its own inventories.
        ''' </summary>
        Public Sub New(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffId As Integer, _
                       ByVal inventoryId As Integer, ByVal langId As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.staffId = staffId
        End Sub

        ''' <summary>
        ''' Fills docData from the Document row and its lines (from DocDetailTemp when isInTempTable).
        ''' oldDocumentId and oldShopId are not read.
        ''' </summary>
        Public Function LoadDocumentDetail(ByVal documentId As Integer, ByVal shopId As Integer, ByVal isInTempTable As Boolean, _
                                           ByVal oldDocumentId As Integer, ByVal oldShopId As Integer, _
                                           ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            Dim tbl As DataTable = objDB.List("SELECT * FROM Document WHERE DocumentID = @DocumentID AND ShopID = @ShopID", _
                                              objCnn, Nothing, DocumentKey(documentId, shopId))
            If tbl.Rows.Count = 0 Then
                resultText = "ไม่พบเอกสารที่ต้องการ"
                Return False
            End If
            Dim row As DataRow = tbl.Rows(0)
            ' docData is replaced with a new object rather than cleared. Reloading therefore never
            ' duplicates lines, and the caller's ByRef variable points at the fresh copy.
            docData = New Document_Data
            docData.DocumentID = documentId
            docData.DocumentShopID = shopId
            ' Object columns are assigned straight to Integer and Decimal properties, which relies
            ' on VB's implicit conversion.
            docData.DocumentType = row("DocumentTypeID")
            ' The number is rebuilt from three columns. For example, year 2026, month 3 and number
            ' 12 give "202603/0012".
            docData.DocumentNumber = Format(row("DocumentYear"), "0000") & Format(row("DocumentMonth"), "00") & "/" & Format(row("DocumentNumber"), "0000")
            docData.DocumentDate = AsDate(row("DocumentDate"))
            docData.DueDate = AsDate(row("DueDate"))
            docData.InsertDate = AsDate(row("InsertDate"))
            docData.ApproveDate = AsDate(row("ApproveDate"))
            docData.ApproveDocStaffID = row("ApproveBy")
            docData.DocumentInventoryID = row("ToInvID")
            docData.TermOfPayment = row("TermOfPayment")
            docData.CreditDay = row("CreditDay")
            docData.VendorID = row("VendorID")
            docData.VendorGroupID = row("VendorGroupID")
            docData.VendorGroupShopID = row("VendorShopID")
            docData.DocumentNote = row("Remark").ToString

            ' Only the table name varies with isInTempTable. The LEFT JOIN keeps lines whose
            ' material row is missing, and their name and code become empty strings.
            Dim lines As DataTable = objDB.List("SELECT d.*, m.MaterialName, m.SupplierMaterialCode FROM " & If(isInTempTable, "DocDetailTemp", "DocDetail") & _
                                                " d LEFT JOIN materials m ON d.ProductID = m.MaterialID" & _
                                                " WHERE d.DocumentID = @DocumentID AND d.ShopID = @ShopID ORDER BY d.DocDetailID", _
                                                objCnn, Nothing, DocumentKey(documentId, shopId))
            For Each line As DataRow In lines.Rows
                docData.DocDetailList.Add(New DocDetail_Data With {
                    .SupplierMaterialCode = line("SupplierMaterialCode").ToString,
                    .MaterialName = line("MaterialName").ToString,
                    .Amount = line("ProductAmount"),
                    .UnitName = line("UnitName").ToString,
                    .PricePerUnit = line("ProductPricePerUnit"),
                    .MaterialDiscount = line("ProductDiscountAmount"),
                    .MaterialVATType = line("ProductTaxType"),
                    .MaterialNetPrice = line("ProductNetPrice"),
                    .MaterialVAT = line("ProductTax")})
            Next
            ' The totals are computed from the loaded lines, not read from the Document row.
            Summarize(docData)
            Return True
        End Function

        ''' <summary>
        ''' Saves a working purchase order's header, then reloads docData from it.
        ''' </summary>
        Public Function SavePODocumentDataIntoDB(ByRef docData As Document_Data, ByVal inventoryId As Integer, ByVal documentDate As Date, _
                                                 ByVal termOfPayment As Integer, ByVal creditDay As Integer, ByVal dueDate As Date, _
                                                 ByVal vendorId As Integer, ByVal vendorGroupId As Integer, ByVal vendorGroupShopId As Integer, _
                                                 ByVal note As String, ByVal invoiceRef As String, ByRef resultText As String) As Boolean
            ' Runs only on a working document. AndAlso skips Reload when no row matched, leaving
            ' docData as it was and resultText set to the status message. DocumentDate is cut to
            ' its date part, but DueDate keeps any time it carries.
            Return UpdateWorkingDocument(docData, "ToInvID = @ToInvID, DocumentDate = @DocumentDate, TermOfPayment = @TermOfPayment, " & _
                                         "CreditDay = @CreditDay, DueDate = @DueDate, VendorID = @VendorID, VendorGroupID = @VendorGroupID, " & _
                                         "VendorShopID = @VendorShopID, Remark = @Remark, InvoiceRef = @InvoiceRef", resultText, _
                                         New MySqlParameter("@ToInvID", inventoryId), New MySqlParameter("@DocumentDate", documentDate.Date), _
                                         New MySqlParameter("@TermOfPayment", termOfPayment), New MySqlParameter("@CreditDay", creditDay), _
                                         New MySqlParameter("@DueDate", dueDate), New MySqlParameter("@VendorID", vendorId), _
                                         New MySqlParameter("@VendorGroupID", vendorGroupId), New MySqlParameter("@VendorShopID", vendorGroupShopId), _
                                         New MySqlParameter("@Remark", note), New MySqlParameter("@InvoiceRef", invoiceRef)) _
                   AndAlso Reload(docData, resultText)
        End Function

        ''' <summary>
        ''' Like SavePODocumentDataIntoDB, but changes only the date, remark and invoice reference
        ''' of a working document, then reloads.
        ''' </summary>
        Public Function SaveROFromPODocumentDataIntoDB(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal note As String, _
                                                       ByVal invoiceRef As String, ByRef resultText As String) As Boolean
            Return UpdateWorkingDocument(docData, "DocumentDate = @DocumentDate, Remark = @Remark, InvoiceRef = @InvoiceRef", resultText, _
                                         New MySqlParameter("@DocumentDate", documentDate.Date), New MySqlParameter("@Remark", note), _
                                         New MySqlParameter("@InvoiceRef", invoiceRef)) AndAlso Reload(docData, resultText)
        End Function

        ''' <summary>
        ''' Stores the supplier invoice's date and amounts on a working receive order.
        ''' </summary>
        Public Function SaveInvoicePODataForRODocumentIntoDB(ByRef docData As Document_Data, ByVal invoiceDate As Date, _
                                                             ByVal amountBeforeVat As Decimal, ByVal vat As Decimal, ByRef resultText As String) As Boolean
            ' No reload follows, so docData is unchanged. LoadDocumentDetail does not read the
            ' invoice columns in any case.
            Return UpdateWorkingDocument(docData, "InvoiceDate = @InvoiceDate, InvoiceAmountBeforeVAT = @InvoiceAmountBeforeVAT, InvoiceVAT = @InvoiceVAT", _
                                         resultText, New MySqlParameter("@InvoiceDate", invoiceDate.Date), _
                                         New MySqlParameter("@InvoiceAmountBeforeVAT", amountBeforeVat), New MySqlParameter("@InvoiceVAT", vat))
        End Function

        ''' <summary>
        ''' Approves as the staff the module was made for.
        ''' </summary>
        Public Function ApprovePODocumentData(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            Return ApprovePODocumentData(docData, staffId, resultText)
        End Function

        Public Function ApprovePODocumentData(ByRef docData As Document_Data, ByVal staffId As Integer, ByRef resultText As String) As Boolean
            ' A purchase order is approved under its existing date. The receive-order and transfer
            ' approvals below take a new date from the caller instead.
            Return ApproveWorkingDocument(docData, docData.DocumentDate, staffId, resultText)
        End Function

        Public Function ApproveROFromPODocumentData(ByRef docData As Document_Data, ByVal newDocumentDate As Date, ByVal staffId As Integer, _
                                                    ByRef resultText As String) As Boolean
            Return ApproveWorkingDocument(docData, newDocumentDate, staffId, resultText)
        End Function

        Public Function ApproveROFromTransferDocumentData(ByRef docData As Document_Data, ByVal newDocumentDate As Date, ByVal staffId As Integer, _
                                                          ByRef resultText As String) As Boolean
            Return ApproveWorkingDocument(docData, newDocumentDate, staffId, resultText)
        End Function

        Public Function ApproveTransferDocumentData(ByRef docData As Document_Data, ByVal newDocumentDate As Date, ByVal staffId As Integer, _
                                                    ByRef resultText As String) As Boolean
            Return ApproveWorkingDocument(docData, newDocumentDate, staffId, resultText)
        End Function

        ''' <summary>
        ''' A document dated after today cannot be approved; otherwise newDocumentDate is its date.
        ''' </summary>
        Public Function Document_CheckValidDateForApproveDocument(ByVal docData As Document_Data, ByRef newDocumentDate As Date, _
                                                                  ByRef resultText As String) As Boolean
            ' Only the date parts are compared, so a document dated today at any hour passes. One
            ' dated tomorrow fails, and newDocumentDate is then left untouched.
            If docData.DocumentDate.Date > Now.Date Then
                resultText = "วันที่เอกสารเกินวันที่ปัจจุบัน ไม่สามารถอนุมัติเอกสารได้"
                Return False
            End If
            ' On success the new date is simply the document's own date, time included;
            ' ApproveWorkingDocument later keeps only its date part.
            newDocumentDate = docData.DocumentDate
            Return True
        End Function

        ''' <summary>
        ''' Fills materialList with one entry a line of the transfer. False when the transfer's source
        ''' inventory (FromInvID) holds less of any material than the transfer takes of it.
        ''' </summary>
        Public Function CheckMaterialInStockEnoughForTransferDocument(ByVal docData As Document_Data, _
                                                                      ByRef materialList As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
            ' Both lists are built from the constants, giving the SQL text "2, 4, 39" and "3,
            ' 102".
            Dim receiveTypes As String = DocumentTypeReceiveOrderFromPO & ", " & DocumentTypeReceiveOrderFromTransfer & ", " & DocumentTypeDirectReceiveOrder
            Dim transferTypes As String = DocumentTypeTransfer & ", " & DocumentTypeTransferWithoutStock
            ' There is one row for each line of the transfer. TransferAmount sums every line of
            ' this document with the same product, in small units. CurrentAmount sums approved
            ' lines of that product: receipts into this transfer's FromInvID add, and transfers
            ' out of it subtract. COALESCE turns no history into 0. For example, 10 boxes of 12
            ' received and 50 sent out leave 70, which covers a transfer of 3 boxes, that is 36.
            Dim tbl As DataTable = objDB.List( _
                "SELECT d.ProductID, " & _
                " (SELECT SUM(t.ProductAmount * t.UnitSmallAmount) FROM DocDetail t" & _
                "   WHERE t.DocumentID = d.DocumentID AND t.ShopID = d.ShopID AND t.ProductID = d.ProductID) AS TransferAmount, " & _
                " (SELECT COALESCE(SUM(CASE WHEN h.DocumentTypeID IN (" & receiveTypes & ") AND h.ToInvID = doc.FromInvID THEN s.ProductAmount * s.UnitSmallAmount" & _
                "                           WHEN h.DocumentTypeID IN (" & transferTypes & ") AND h.FromInvID = doc.FromInvID THEN -s.ProductAmount * s.UnitSmallAmount" & _
                "                           ELSE 0 END), 0)" & _
                "   FROM DocDetail s INNER JOIN Document h ON s.DocumentID = h.DocumentID AND s.ShopID = h.ShopID" & _
                "   WHERE h.DocumentStatus = " & DocumentStatusApproved & " AND s.ProductID = d.ProductID) AS CurrentAmount" & _
                " FROM DocDetail d INNER JOIN Document doc ON d.DocumentID = doc.DocumentID AND d.ShopID = doc.ShopID" & _
                " WHERE doc.DocumentID = @DocumentID AND doc.ShopID = @ShopID ORDER BY d.DocDetailID", _
                objCnn, Nothing, DocumentKey(docData.DocumentID, docData.DocumentShopID))
            ' Every row is added even after a shortage is found, so the caller gets the full list.
            ' A transfer with no lines returns True with an empty list.
            Dim enough As Boolean = True
            materialList = New List(Of MaterialTransferAndCurrentAmount_Data)
            For Each row As DataRow In tbl.Rows
                materialList.Add(New MaterialTransferAndCurrentAmount_Data With {
                    .MaterialID = row("ProductID"), .TransferAmount = row("TransferAmount"), .CurrentAmount = row("CurrentAmount")})
                ' Both values are Objects, so this comparison is late-bound on the column values.
                If row("CurrentAmount") < row("TransferAmount") Then
                    enough = False
                End If
            Next
            Return enough
        End Function

        ''' <summary>
        ''' Cancels a document that is not cancelled yet, noting who and when. An approved document
        ''' cancelled this way drops out of the stock.
        ''' </summary>
        Public Function CancelDocument(ByRef docData As Document_Data, ByVal staffId As Integer, ByRef resultText As String) As Boolean
            ' Any status except cancelled may be cancelled, approved documents included. docData
            ' is not reloaded, so it still shows the old state.
            Return UpdateDocument(docData, "DocumentStatus = " & DocumentStatusCancelled & ", CancelBy = @CancelBy, CancelDate = @CancelDate", _
                                  "DocumentStatus <> " & DocumentStatusCancelled, "เอกสารนี้ถูกยกเลิกไปแล้ว", resultText, _
                                  New MySqlParameter("@CancelBy", staffId), New MySqlParameter("@CancelDate", Now))
        End Function

        ''' <summary>
        ''' Starts docData afresh as a document of docType for shopId.
        ''' </summary>
        Public Function NewPODirectRODocument(ByVal docType As Integer, ByVal shopId As Integer, ByRef docData As Document_Data, _
                                              ByRef msg As String) As Boolean
            ' Nothing is written to the database. DocumentID stays 0 until
            ' SaveDirectRODocumentDataIntoDB inserts the document.
            docData = New Document_Data With {.DocumentType = docType, .DocumentShopID = shopId}
            Return True
        End Function

        ''' <summary>
        ''' Inserts docData as a working document into the shop's inventory, numbered by ImportDocument,
        ''' then reloads docData from it.
        ''' </summary>
        Public Function SaveDirectRODocumentDataIntoDB(ByRef docData As Document_Data, ByVal shopId As Integer, ByVal documentDate As Date, _
                                                       ByVal vendorId As Integer, ByVal vendorGroupId As Integer, ByVal vendorShopId As Integer, _
                                                       ByVal note As String, ByVal invoiceRef As String, ByRef msg As String) As Boolean
            Dim newDocId As Integer
            ' The insert runs in its own transaction. An exception rolls it back and returns its
            ' message in msg.
            Dim objTrans As MySqlTransaction = objCnn.BeginTransaction()
            Try
                ' The status passed is working, so the new document can still be edited, gain
                ' lines and be approved later. The load below uses newDocId after this call.
                ImportDocument.CreateAndApproveNewDocument(objDB, objCnn, objTrans, newDocId, shopId, vendorId, vendorGroupId, vendorShopId, _
                                                           shopId, shopId, 0, docData.DocumentType, DocumentStatusWorking, documentDate, _
                                                           0, 0, 0, 0, note, invoiceRef, Utilitys.FormatDateTime(Now), staffId, "NULL", 0, AddAtHeadOffice)
                objTrans.Commit()
            Catch ex As Exception
                objTrans.Rollback()
                msg = ex.Message
                Return False
            End Try
            ' Runs after the commit. docData is replaced by the stored document, which has no
            ' lines yet.
            Return LoadDocumentDetail(newDocId, shopId, False, 0, 0, docData, msg)
        End Function

        ''' <summary>
        ''' Adds one line to docData's document. unitId is a UnitLargeID of the material's unit ratio, or
        ''' the material's own small unit. Type 2 prices include 7% VAT, type 1 adds 7% on top of the
        ''' net, any other type has none; the discount comes off the net.
        ''' </summary>
        Public Function AddDocDetailForRODocument(ByRef docData As Document_Data, ByVal materialId As Integer, ByVal qty As Decimal, _
                                                  ByVal unitId As Integer, ByVal pricePerUnit As Decimal, ByVal discountPercent As Decimal, _
                                                  ByVal discountAmount As Decimal, ByVal vatType As Integer, ByRef msg As String) As Boolean
            ' unitratio is joined on the given unit. If unitId is not a large unit of this
            ' material's small unit, UnitSmallAmount comes back NULL. A missing material gives no
            ' row at all.
            Dim tbl As DataTable = objDB.List( _
                "SELECT m.MaterialName, m.SupplierMaterialCode, m.UnitSmallID, us.UnitSmallName, ul.UnitLargeName," & _
                " r.UnitSmallRatio / r.UnitLargeRatio AS UnitSmallAmount FROM materials m" & _
                " LEFT JOIN unitsmall us ON m.UnitSmallID = us.UnitSmallID" & _
                " LEFT JOIN unitratio r ON r.UnitSmallID = m.UnitSmallID AND r.UnitLargeID = @UnitID" & _
                " LEFT JOIN unitlarge ul ON r.UnitLargeID = ul.UnitLargeID WHERE m.MaterialID = @MaterialID", _
                objCnn, Nothing, New MySqlParameter("@UnitID", unitId), New MySqlParameter("@MaterialID", materialId))
            If tbl.Rows.Count = 0 Then
                msg = "ไม่พบวัตถุดิบที่ต้องการ"
                Return False
            End If
            Dim material As DataRow = tbl.Rows(0)
            Dim unitName As String = material("UnitSmallName").ToString
            Dim unitSmallAmount As Decimal = 1
            ' With a ratio row of UnitSmallRatio 12 and UnitLargeRatio 1, one large unit is 12
            ' small units, so a qty of 2 is 24 small units. With no ratio row, the small unit's
            ' name and a factor of 1 are kept.
            If Not IsDBNull(material("UnitSmallAmount")) Then
                unitName = material("UnitLargeName").ToString
                unitSmallAmount = material("UnitSmallAmount")
            End If

            ' For example, qty 10 at 100 with 5% and 20 off gives a discount of 50 + 20 = 70 and a
            ' net of 930. Type 2 then gives VAT 930 × 7 / 107 ≈ 60.84 and a net of ≈ 869.16. Type
            ' 1 gives VAT 65.1 and leaves the net at 930. Nothing is rounded here.
            Dim discount As Decimal = qty * pricePerUnit * discountPercent / 100 + discountAmount
            Dim netPrice As Decimal = qty * pricePerUnit - discount
            Dim vat As Decimal = 0
            If vatType = 2 Then
                vat = netPrice * 7 / 107
                netPrice = netPrice - vat
            ElseIf vatType = 1 Then
                vat = netPrice * 7 / 100
            End If

            ' The line number is the loaded line count plus one, so docData must hold the
            ' document's current lines. It also needs a saved DocumentID and shop.
            Dim detail As String = ImportDocument.StringForAddNewDocumentDetail(docData.DocumentID, docData.DocumentShopID, docData.DocDetailList.Count + 1, _
                                                                                materialId, qty, discountPercent, discount, pricePerUnit, 0, pricePerUnit, _
                                                                                vat, vatType, material("UnitSmallID"), unitId, unitName, unitSmallAmount, _
                                                                                netPrice, 0, 0, 0, qty * unitSmallAmount, 0)
            ' The line is inserted outside any transaction, and no status check is made here. The
            ' local list is then extended rather than reloaded from the database.
            ImportDocument.InsertGroupOfDocumentDetail(objDB, objCnn, Nothing, detail, False)
            docData.DocDetailList.Add(New DocDetail_Data With {
                .SupplierMaterialCode = material("SupplierMaterialCode").ToString, .MaterialName = material("MaterialName").ToString,
                .Amount = qty, .UnitName = unitName, .PricePerUnit = pricePerUnit, .MaterialDiscount = discount,
                .MaterialVATType = vatType, .MaterialNetPrice = netPrice, .MaterialVAT = vat})
            Summarize(docData)
            Return True
        End Function

        ''' <summary>
        ''' Approves a working document dated documentDate, then reloads docData.
        ''' </summary>
        Private Function ApproveWorkingDocument(ByRef docData As Document_Data, ByVal documentDate As Date, ByVal staffId As Integer, _
                                                ByRef resultText As String) As Boolean
            ' The new date is written only while the document is working. If that update matches
            ' no row, approval is not attempted and resultText holds the status message.
            If Not UpdateWorkingDocument(docData, "DocumentDate = @DocumentDate", resultText, New MySqlParameter("@DocumentDate", documentDate.Date)) Then
                Return False
            End If
            ' The approval is a separate call made after the date update, with no transaction
            ' around the two.
            ImportDocument.ApproveDocument(objDB, objCnn, Nothing, docData.DocumentID, docData.DocumentShopID, Utilitys.FormatDateTime(Now), staffId)
            Return Reload(docData, resultText)
        End Function

        Private Function UpdateWorkingDocument(ByVal docData As Document_Data, ByVal setList As String, ByRef resultText As String, _
                                               ByVal ParamArray values() As MySqlParameter) As Boolean
            ' Serves every edit and approval, so a document that is approved or cancelled cannot
            ' be changed through these methods.
            Return UpdateDocument(docData, setList, "DocumentStatus = " & DocumentStatusWorking, "เอกสารนี้ไม่อยู่ในสถานะรออนุมัติ", resultText, values)
        End Function

        ''' <summary>
        ''' Sets setList on the document when it is in the status that statusCondition asks for;
        ''' otherwise resultText is failText.
        ''' </summary>
        Private Function UpdateDocument(ByVal docData As Document_Data, ByVal setList As String, ByVal statusCondition As String, _
                                        ByVal failText As String, ByRef resultText As String, ByVal ParamArray values() As MySqlParameter) As Boolean
            ' The key parameters come first, then the caller's. setList therefore must not use the
            ' names @DocumentID or @ShopID.
            Dim parameters As New List(Of MySqlParameter)(DocumentKey(docData.DocumentID, docData.DocumentShopID))
            parameters.AddRange(values)
            ' UpdateDate is set by the server's clock. A result of 0 means either no such document
            ' or the wrong status, and both cases report failText.
            If objDB.sqlExecute("UPDATE Document SET " & setList & ", UpdateDate = NOW() WHERE DocumentID = @DocumentID AND ShopID = @ShopID AND " & _
                                statusCondition, objCnn, Nothing, parameters.ToArray()) = 0 Then
                resultText = failText
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reads docData anew from the database after a change to its row.
        ''' </summary>
        Private Function Reload(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' Always reads DocDetail, never DocDetailTemp, and replaces docData with a new object.
            Return LoadDocumentDetail(docData.DocumentID, docData.DocumentShopID, False, 0, 0, docData, resultText)
        End Function

        Private Shared Function DocumentKey(ByVal documentId As Integer, ByVal shopId As Integer) As MySqlParameter()
            Return {New MySqlParameter("@DocumentID", documentId), New MySqlParameter("@ShopID", shopId)}
        End Function

        Private Shared Function AsDate(ByVal value As Object) As Date
            ' A NULL column gives Nothing, that is, the default Date.
            Return If(IsDBNull(value), Nothing, CDate(value))
        End Function

        ''' <summary>
        ''' SubTotal is derived as net plus discount. For the type 2 line worked above, that is
        ''' 869.16 + 70 = 939.16, not 1000, because the VAT was already taken out of the net.
        ''' GrandTotal adds the VAT back, giving 930.
        ''' </summary>
        Private Shared Sub Summarize(ByVal docData As Document_Data)
            Dim summary As New DocSummary_Data
            For Each line As DocDetail_Data In docData.DocDetailList
                summary.Discount += line.MaterialDiscount
                summary.NetPrice += line.MaterialNetPrice
                summary.TotalVAT += line.MaterialVAT
            Next
            summary.SubTotal = summary.NetPrice + summary.Discount
            summary.GrandTotal = summary.NetPrice + summary.TotalVAT
            docData.DocSummary = summary
        End Sub

    End Class

End Namespace
