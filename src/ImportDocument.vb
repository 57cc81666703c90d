' Creates inventory documents and their detail rows in a MySQL database through CDBUtil, and turns
' pipe-delimited receive files into approved direct receive-order documents. Document IDs come
' from a per-shop MaxDocumentID counter, and document numbers come from a MaxDocumentNumber
' counter kept per shop, type, year and month. Each counter is seeded from the Document or
' DocumentBatch table when its row is missing (or, for IDs, out of range) and stores the value it
' hands out, so the next call adds one. CreateAndApproveNewDocument inserts the Document row
' before numbering it, because numbering updates an existing row. The text import stages the file
' in a caller-named table, logs each invoice group in log_receivedocument, then validates and
' creates one document per invoice, writing an outcome code to the log.
Imports Microsoft.VisualBasic
Imports System.IO

Imports System.Web.HttpServerUtility
Imports System.Web.UI.Page

Imports System.Web.UI

Imports System.Globalization
Imports System.Collections.Generic
Imports System.Text

Imports CLRUtility
Imports POSMySQL.POSControl
Imports POSMySQL

Imports MySql.Data
Imports MySql.Data.MySqlClient

Imports POSDocument
Imports POSInventoryModule
Imports POSInventoryPOROModule
Imports System.Web
Imports POSInvReceive
Imports System.Web.HttpContext
Public Class ImportDocument
    ''' <summary>
    ''' Returns the new DocumentID and also writes it to newDocID. The order matters: the ID is
    ''' taken first, the row is inserted with it, and only then does InsertDocumentHeader fill in
    ''' year, month and number. That last step is an UPDATE, so it would change nothing if the row
    ''' did not exist yet. createDate and approveDate are joined into the SQL as they are, so they
    ''' must already be SQL date literals, such as the output of Utilitys.FormatDateTime.
    ''' </summary>
    Public Shared Function CreateAndApproveNewDocument(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                       ByVal objTrans As MySqlTransaction, ByRef newDocID As Integer, _
                                                       ByVal docShopID As Integer, _
                                                       ByVal vendorId As Integer, _
                                                       ByVal vendorGroupId As Integer, _
                                                       ByVal vendorShopId As Integer, _
                                                       ByVal productLevelID As Integer, _
                                                       ByVal toInvID As Integer, _
                                                       ByVal fromInvID As Integer, _
                                                       ByVal docTypeID As Integer, _
                                                       ByVal docStatus As Integer, _
                                                       ByVal docDate As Date, _
                                                       ByVal docRefID As Integer, _
                                                       ByVal docRefShopID As Integer, _
                                                       ByVal docBatchID As Integer, _
                                                       ByVal docBatchShopID As Integer, _
                                                       ByVal documentNote As String, _
                                                       ByVal invoiceRef As String, _
                                                       ByVal createDate As String, _
                                                       ByVal createBy As Integer, _
                                                       ByVal approveDate As String, _
                                                       ByVal approveStaffID As Integer, _
                                                       ByVal addAtHeadOrBranch As Integer) As Integer

        ' Takes the next ID for this shop from the document counter, not the batch counter (last
        ' argument 0). addAtHeadOrBranch picks the head-office or branch ID range for shops other
        ' than 1.
        newDocID = GetNewDocumentIDFromMaxDocumentID(objDB, objCnn, objTrans, docShopID, addAtHeadOrBranch, 0)
        'create document header and support approve
        Dim strsql As String = "Insert INTO Document(DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, " & _
                        " ProductLevelID, ToInvID, FromInvID, " & _
                        " DocumentIDRef, DocIDRefShopID, DocumentBatchID, DocumentBatchShopID, " & _
                        "Remark,invoiceref, InputBy, InsertDate, " & _
                        " ApproveBy, ApproveDate,UpdateDate,NewSend,VendorId,VendorGroupId,VendorShopId) VALUES (" & newDocID & ", " & _
                        docShopID & ", " & _
                        docTypeID & ", " & _
                        docStatus & "," & _
                        Utilitys.FormatDate(docDate) & ", " & _
                        productLevelID & ", " & _
                        toInvID & ", " & _
                        fromInvID & ", " & _
                        docRefID & ", " & _
                        docRefShopID & ", " & _
                        docBatchID & ", " & _
                        docBatchShopID & ", '" & _
                        MySqlHelper.EscapeString(If(documentNote, String.Empty)) & "','" & _
                        MySqlHelper.EscapeString(If(invoiceRef, String.Empty)) & "', " & _
                        createBy & ", " & _
                        createDate & ", " & _
                        approveStaffID & ", " & _
                        approveDate & "," & _
                        Utilitys.FormatDateTime(Now) & ",1," & vendorId & "," & vendorGroupId & "," & vendorShopId & " ) "

        ' The status, approver and approve date come straight from the arguments. The row also
        ' gets UpdateDate set to the current time and NewSend set to 1.
        objDB.sqlExecute(strsql, objCnn, objTrans)

        ' Runs inside the same transaction, so the per-month document number is reserved together
        ' with the insert.
        InsertDocumentHeader(objDB, objCnn, objTrans, newDocID, docShopID, docTypeID, docDate, 1, 2)

        Return newDocID
    End Function

    ''' <summary>
    ''' Builds one parenthesised VALUES tuple for InsertGroupOfDocumentDetail. The argument order
    ''' differs from the column order: materialUnitSmallID goes second after materialID
    ''' (ProductUnit), and selectUnitID and selectUnitName come after taxType. Any change here must
    ''' keep the tuple aligned with that INSERT's column list. Callers join several tuples with
    ''' commas to insert many lines in one statement.
    ''' </summary>
    Public Shared Function StringForAddNewDocumentDetail(ByVal docID As Integer, _
                                                          ByVal docShopID As Integer, _
                                                          ByVal docDetailID As Integer, _
                                                          ByVal materialID As Integer, _
                                                          ByVal materialAmount As Decimal, _
                                                          ByVal percentDiscount As Decimal, _
                                                          ByVal amountDiscount As Decimal, _
                                                          ByVal pricePerUnit As Decimal, _
                                                          ByVal markup As Decimal, _
                                                          ByVal pricePerUnitBeforeMark As Decimal, _
                                                          ByVal materialTax As Decimal, _
                                                          ByVal taxType As Integer, _
                                                          ByVal materialUnitSmallID As Integer, _
                                                          ByVal selectUnitID As Integer, _
                                                          ByVal selectUnitName As String, _
                                                          ByVal unitSmallAmount As Decimal, _
                                                          ByVal materialNetPrice As Decimal, _
                                                          ByVal requestSmallAmount As Decimal, _
                                                          ByVal prepareSmallAmount As Decimal, _
                                                          ByVal transferSmallAmount As Decimal, _
                                                          ByVal roSmallAmount As Decimal, _
                                                          ByVal defaultForCompare As Integer) As String

        Dim strsql As String = "(" & docDetailID & ", " & _
                                docID & ", " & _
                                docShopID & ", " & _
                                materialID & ", " & _
                                materialUnitSmallID & ", " & _
                                materialAmount & ", " & _
                                percentDiscount & ", " & _
                                amountDiscount & "," & _
                                pricePerUnit & "," & _
                                markup & ", " & _
                                pricePerUnitBeforeMark & ", " & _
                                materialTax & ", " & _
                                taxType & ", " & _
                                selectUnitID & ", '" & _
                                MySqlHelper.EscapeString(If(selectUnitName, String.Empty)) & "', " & _
                                unitSmallAmount & ", " & _
                                materialNetPrice & ", " & _
                                requestSmallAmount & ", " & _
                                prepareSmallAmount & ", " & _
                                transferSmallAmount & ", " & _
                                roSmallAmount & ", " & _
                                defaultForCompare & " )"

        Return strsql
    End Function

    ''' <summary>
    ''' groupOfDocDetail must hold at least one tuple from StringForAddNewDocumentDetail, with
    ''' several joined by commas. It is appended directly after VALUES. The result is whatever
    ''' sqlExecute returns.
    ''' </summary>
    Public Shared Function InsertGroupOfDocumentDetail(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                   ByVal objTrans As MySqlTransaction, ByVal groupOfDocDetail As String, _
                                                   ByVal IsInTempTable As Boolean) As Integer
        Dim strTable As String
        ' DocDetailTemp and DocDetail get the same column list, so the same tuples work for either
        ' table.
        If IsInTempTable = True Then
            strTable = " DocDetailTemp "
        Else
            strTable = " DocDetail "
        End If

        Dim strsql As String = "Insert INTO " & strTable & "(DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, " & _
                                " ProductDiscount, ProductDiscountAmount, ProductPricePerUnit, MarkUp, PricePerUnitBeforeMark, " & _
                                " ProductTax, ProductTaxType, UnitID, UnitName, UnitSmallAmount, ProductNetPrice, RequestSmallAmount, PrepareSmallAmount, " & _
                                " TransferSmallAmount, ROSmallAmount, DefaultInCompare) VALUES" & _
                                 groupOfDocDetail
        Return objDB.sqlExecute(strsql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Sets the document's status to 2 and records who approved it. Only the row matching both
    ''' DocumentID and ShopID changes. approveDate must already be a SQL date literal, because it is
    ''' joined into the SQL unquoted.
    ''' </summary>
    Public Shared Function ApproveDocument(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, _
                                       ByVal objTrans As MySqlTransaction, ByVal docID As Integer, _
                                       ByVal docShopID As Integer, ByVal approveDate As String, _
                                       ByVal approveStaffID As Integer) As Integer
        Dim strsql As String
        strsql = "Update Document Set DocumentStatus = 2, ApproveBy = " & approveStaffID & ", ApproveDate = " & approveDate & _
        " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return objDB.sqlExecute(strsql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Numbers a Document row that already exists. The month counter supplies the number together
    ''' with the year and month it belongs to, and all three are written to the row. Because the
    ''' counter is keyed by month, numbering starts again in each new month and for each document
    ''' type.
    ''' </summary>
    Public Shared Function InsertDocumentHeader(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                ByVal objTrans As MySqlTransaction, ByVal docID As Integer, _
                                                ByVal docShopID As Integer, ByVal docType As Integer, _
                                                ByVal docDate As Date, ByVal yearType As Integer, _
                                                ByVal langID As Integer) As Integer
        Dim docYear As Integer
        Dim docMonth As Integer
        ' Passes 0 for isDocOrBatch, so the document counter is used rather than the batch
        ' counter. docYear and docMonth come back through ByRef.
        Dim newDocNumber As Integer = GetAndUpdateDocumentNumber(objDB, objCnn, objTrans, docShopID, docType, docDate, 0, docYear, docMonth)

        Dim strsql As String

        strsql = "Update Document Set DocumentYear = " & docYear & ", DocumentMonth = " & docMonth & ", " & _
        "DocumentNumber = " & newDocNumber & _
        " Where DocumentID = " & docID & " AND ShopID = " & docShopID
        Return objDB.sqlExecute(strsql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Returns the next number for a shop, type, year and month, and stores that number as the new
    ''' maximum. For example, a stored maximum of 41 returns 42 and saves 42. isDocOrBatch 0 numbers
    ''' documents and any other value numbers batches, and each kind has its own counter row and
    ''' seed table.
    ''' </summary>
    Public Shared Function GetAndUpdateDocumentNumber(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                      ByVal docShopID As Integer, ByVal docType As Integer, ByVal docDate As Date, _
                                                      ByVal isDocOrBatch As Integer, ByRef docYear As Integer, ByRef docMonth As Integer) As Integer

        Dim USCulture As CultureInfo = CultureInfo.InvariantCulture
        Dim tblMax As DataTable
        ' Formatting with the invariant culture gives the Gregorian year whatever the thread's
        ' culture is, and the four-digit string is then converted to an Integer.
        Dim intDocYear As Integer = docDate.ToString("yyyy", USCulture)
        Dim intDocMonth As Integer = docDate.Month
        Dim newMaxDocumentNumber As Integer = 0
        Dim strsql As String

        ' The counter row is looked up by all five key columns. This uses the same key that
        ' InsertOrUpdateMaxDocumentNumber writes.
        strsql = "Select MaxDocumentNumber From MaxDocumentNumber " & _
                        "Where DocumentYear = " & intDocYear & _
                        " AND DocumentMonth = " & intDocMonth & _
                        " AND  DocType = " & docType & _
                        " AND ShopID = " & docShopID & _
                        " AND IsDocumentOrBatch = " & isDocOrBatch
        tblMax = objDB.List(strsql, objCnn, objTrans)

        ' When no counter row exists, the seed comes from the highest number already used in that
        ' month for that type, plus one, so numbers carry on after existing documents.
        If tblMax.Rows.Count = 0 Then
            If isDocOrBatch = 0 Then
                strsql = "Select Count(*) as NumRow, Max(DocumentNumber) + 1 as NewID From Document " & _
                "Where DocumentYear = " & intDocYear & _
                " AND DocumentMonth = " & intDocMonth & _
                " AND  ShopID = " & docShopID & _
                " AND DocumentTypeID = " & docType
            Else
                strsql = "Select Count(*) as NumRow, Max(BatchNumber) + 1 as NewID From DocumentBatch " & _
                "Where BatchYear = " & intDocYear & _
                " AND BatchMonth = " & intDocMonth & _
                " AND  ShopID = " & docShopID & _
                " AND BatchTypeID = " & docType
            End If

            tblMax = objDB.List(strsql, objCnn, objTrans)
            ' When NumRow is 0, Max(...) + 1 would be NULL, so numbering starts at 1. Otherwise
            ' the existing maximum 9 gives 10.
            If tblMax.Rows(0).Item("NumRow") = 0 Then
                newMaxDocumentNumber = 1
            Else
                newMaxDocumentNumber = tblMax.Rows(0).Item("NewID")
            End If
            ' The final True makes the helper insert a new counter row holding the number being
            ' returned.
            InsertOrUpdateMaxDocumentNumber(objDB, objCnn, objTrans, docShopID, docType, intDocYear, intDocMonth, newMaxDocumentNumber, isDocOrBatch, True)
        Else
            ' The stored value is the last number handed out, so one is added to it, and the row
            ' is updated in place.
            newMaxDocumentNumber = tblMax.Rows(0).Item("MaxDocumentNumber") + 1
            InsertOrUpdateMaxDocumentNumber(objDB, objCnn, objTrans, docShopID, docType, intDocYear, intDocMonth, newMaxDocumentNumber, isDocOrBatch, False)
        End If
        ' The year and month used for the counter go back to the caller, so the document row is
        ' stamped with the same period its number came from.
        docYear = intDocYear
        docMonth = intDocMonth
        Return newMaxDocumentNumber
    End Function

    ''' <summary>
    ''' addNew chooses between inserting a counter row and updating the existing one. Both use the
    ''' key of shop, type, year, month and document-or-batch flag. The caller must pick correctly:
    ''' updating a missing row changes nothing.
    ''' </summary>
    Private Shared Function InsertOrUpdateMaxDocumentNumber(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                     ByVal docShopID As Integer, ByVal docType As Integer, ByVal docYear As Integer, _
                                                     ByVal docMonth As Integer, ByVal maxDocumentNumber As Integer, ByVal isDocOrBatch As Integer, _
                                                     ByVal addNew As Boolean) As Integer
        Dim strsql As String
        If addNew Then

            strsql = "Insert INTO MaxDocumentNumber(ShopID, DocType, IsDocumentOrBatch, DocumentYear, DocumentMonth, MaxDocumentNumber) VALUES(" & _
                     docShopID & ", " & _
                     docType & ", " & _
                     isDocOrBatch & ", " & _
                     docYear & "," & _
                     docMonth & "," & _
                     maxDocumentNumber & ")"
        Else
            strsql = "Update MaxDocumentNumber Set MaxDocumentNumber = " & maxDocumentNumber & _
                            " Where ShopID = " & docShopID & _
                            " AND DocType = " & docType & _
                            " AND  DocumentYear = " & docYear & _
                            " AND DocumentMonth = " & docMonth & _
                            " AND IsDocumentOrBatch = " & isDocOrBatch
        End If
        objDB.sqlExecute(strsql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Returns the next DocumentID (isDocOrBatch 0) or DocumentBatchID (otherwise) for a shop, and
    ''' stores it in MaxDocumentID. For shops other than 1, IDs added at head office (headOrBranch
    ''' 0) sit at 500000 and above, and IDs added at a branch sit below 500000. Shop 1 has one plain
    ''' sequence.
    ''' </summary>
    Private Shared Function GetNewDocumentIDFromMaxDocumentID(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                              ByVal objTrans As MySqlTransaction, ByVal docShopID As Integer, _
                                                              ByVal headOrBranch As Integer, ByVal isDocOrBatch As Integer) As Integer

        Dim AddNew As Boolean
        Dim strsql As String
        Dim tblMax As DataTable
        Dim newMaxDocID As Integer
        ' This is the boundary between the two ID ranges. It is the first ID head office uses, and
        ' branch IDs stay strictly below it.
        Dim headStartDocumentID As Integer = 500000
        ' The stored value is the last ID handed out. Each call writes back the ID it returns.
        strsql = "Select MaxDocumentID as MaxDocID From MaxDocumentID Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
        tblMax = objDB.List(strsql, objCnn, objTrans)
        ' A stored counter is reused only if its next value falls in the range of the side that is
        ' adding. Otherwise the counter row is deleted and rebuilt from the Document or
        ' DocumentBatch table. For example, a branch counter at 499999 gives 500000, head office's
        ' first ID, so it is rebuilt. A counter at 500010 gives 500011 and is rebuilt too.
        If tblMax.Rows.Count <> 0 Then
            newMaxDocID = tblMax.Rows(0).Item("MaxDocID") + 1
            ' Shop 1 always reuses its counter and skips the range check, so its IDs just keep
            ' counting up.
            If docShopID <> 1 Then
                If headOrBranch = 0 Then 'add at Head Office
                    If newMaxDocID > headStartDocumentID Then
                        AddNew = False
                    Else
                        AddNew = True
                    End If
                Else 'add at Branch 
                    If newMaxDocID > 0 And newMaxDocID < headStartDocumentID Then
                        AddNew = False
                    Else
                        AddNew = True
                    End If
                End If
                If AddNew Then
                    ' The out-of-range row is deleted here so it can be inserted again further
                    ' down with a rebuilt value.
                    strsql = " Delete From MaxDocumentID Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
                    objDB.sqlExecute(strsql, objCnn, objTrans)
                End If
            Else
                AddNew = False
            End If
        Else
            ' With no counter row at all, the next ID is rebuilt from the table.
            AddNew = True
        End If

        If AddNew = True Then
            ' The rebuild starts from the highest ID already stored for the shop, from either
            ' range, plus one. The range checks below then correct it.
            If isDocOrBatch = 0 Then
                strsql = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document " & _
                        "Where ShopID = " & docShopID
            Else
                strsql = "Select Max(DocumentBatchID) as MaxDocID, Count(DocumentBatchID) as RowCount From DocumentBatch " & _
                        "Where ShopID = " & docShopID
            End If
            tblMax = objDB.List(strsql, objCnn, objTrans)
            If tblMax.Rows(0).Item("RowCount") <> 0 Then
                newMaxDocID = tblMax.Rows(0).Item("MaxDocID") + 1
            Else
                ' With no rows for the shop, head office starts at 500000 and a branch or shop 1
                ' starts at 1.
                If docShopID <> 1 Then
                    If headOrBranch = 0 Then
                        newMaxDocID = headStartDocumentID
                    Else
                        newMaxDocID = 1
                    End If
                Else
                    newMaxDocID = 1
                End If

            End If

            ' The first pass ignored ranges. For example, head office with existing IDs up to 120
            ' gets 121 here, which is raised to 500000.
            If docShopID <> 1 Then
                If headOrBranch = 0 Then 'add at Head Office
                    If newMaxDocID < headStartDocumentID Then
                        newMaxDocID = headStartDocumentID
                    End If
                Else 'add at Branch 
                    ' For a branch, a value above the boundary means head-office IDs exist. The
                    ' search is repeated only below the boundary: with IDs up to 500020 and branch
                    ' IDs up to 120, the branch gets 121.
                    If newMaxDocID > headStartDocumentID Then
                        If isDocOrBatch = 0 Then
                            strsql = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document " & _
                                    "Where ShopID = " & docShopID & _
                                    " AND DocumentID < " & headStartDocumentID

                        Else
                            strsql = "Select Max(DocumentBatchID) as MaxDocID, Count(DocumentBatchID) as RowCount From DocumentBatch " & _
                                    "Where ShopID = " & docShopID & _
                                    " AND DocumentBatchID < " & headStartDocumentID
                        End If
                        tblMax = objDB.List(strsql, objCnn, objTrans)
                        If tblMax.Rows(0).Item("RowCount") <> 0 Then
                            ' If the lower range is full, meaning its maximum is 499999, the value
                            ' found in the first pass is kept.
                            If tblMax.Rows(0).Item("MaxDocID") + 1 < headStartDocumentID Then
                                newMaxDocID = tblMax.Rows(0).Item("MaxDocID") + 1
                            End If
                        Else
                            ' No branch-range IDs exist yet, so the branch starts at 1.
                            newMaxDocID = 1
                        End If
                    End If
                End If
            End If

            ' Inserts rather than updates, because this path runs either when no counter row
            ' existed or after the stale row was deleted above.
            strsql = "Insert INTO MaxDocumentID(MaxDocumentID, ShopID, IsDocumentOrBatch) VALUES(" & newMaxDocID & ", " & docShopID & ", " & isDocOrBatch & ")"
            objDB.sqlExecute(strsql, objCnn, objTrans)
        Else
            'Update max document id
            strsql = " Update MaxDocumentID Set MaxDocumentID = " & newMaxDocID & " Where ShopID = " & docShopID & _
            " AND IsDocumentOrBatch = " & isDocOrBatch
            ' The reused counter is advanced to the ID being returned, so a second call within the
            ' same transaction gets the next one.
            objDB.sqlExecute(strsql, objCnn, objTrans)
        End If

        Return newMaxDocID
    End Function

    ''' <summary>
    ''' Overwrites the stored last-used ID for a shop and kind. The next
    ''' GetNewDocumentIDFromMaxDocumentID call then returns this value plus one, as long as that is
    ''' in range. If no counter row exists, the UPDATE matches nothing and the counter is rebuilt on
    ''' the next request.
    ''' </summary>
    Public Shared Function UpdateNextMaxDocumentIDInMaxDocumentID(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                     ByVal objTrans As MySqlTransaction, ByVal nextMaxDocID As Integer, _
                                                     ByVal docShopID As Integer, ByVal isDocOrBatch As Integer) As Integer

        Dim strsql As String
        strsql = " Update MaxDocumentID Set MaxDocumentID = " & nextMaxDocID & " Where ShopID = " & docShopID & _
        " AND IsDocumentOrBatch = " & isDocOrBatch
        objDB.sqlExecute(strsql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Imports one receive file in stages: parse it into memory, stage the rows in tableName under
    ''' batchNumber, log each PO and invoice group, then create and approve one direct receive-order
    ''' document per invoice that passes the checks. These statements pass no transaction, so each
    ''' invoice's log update and document are written separately. If the file does not exist,
    ''' nothing is done.
    ''' </summary>
    Public Shared Function AutoCreateReceiveOrderFromTextFile(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal batchNumber As String, _
                                                   ByVal tableName As String, ByVal currentPath As String, ByVal currentFileName As String, _
                                                   ByVal shopId As Integer, ByVal staffId As Integer, ByVal validate_vendor As Boolean) As Integer

        Dim query As String = ""
        Dim objRead As StreamReader
        Dim objMatTmp As MaterialTemplate
        Dim matList As New List(Of MaterialTemplate)

        Dim newMaxDocID As Integer
        Dim vat_type_of_material As Integer
        Dim vat As Decimal
        Dim netPrice As Decimal
        Dim totalAll As Decimal
        Dim read_row As Integer = 0
        Dim qty_of_material As Decimal
        Dim newDocData As New Document_Data
        ' One module instance is shared by every invoice in the file. It is created for the given
        ' staff and shop.
        Dim POModule As New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffId, shopId, 2)
        ' These are the doc_status codes written to log_receivedocument. Rows whose invoice is
        ' never resolved keep doc_status NULL.
        Dim status_document_import_success As Integer = 2
        Dim status_document_duplicate As Integer = 33
        Dim status_document_missing_materialcode As Integer = 11
        Dim status_document_missing_vendorcode As Integer = 22

        If File.Exists(currentPath) = True Then

            objRead = File.OpenText(currentPath)
            Dim currentRow As String = ""
            Dim arr() As String
            'Read file come from line 
            Try
                While Not objRead.EndOfStream
                    currentRow = objRead.ReadLine()
                    ' Blank lines are skipped but still counted in read_row. The first physical
                    ' line, whether blank or not, is therefore always treated as a header and
                    ' ignored.
                    If Trim(currentRow) <> "" Then
                        If read_row > 0 Then

                            objMatTmp = New MaterialTemplate

                            ' Fields are pipe-separated. Index 0 is not read. Indexes 1 to 4 hold
                            ' PO code, PO date, invoice code and invoice date, 5 is the material
                            ' code, 6 the quantity, 7 the net price, 8 the VAT type, and 9 and 10
                            ' the vendor code and name.
                            objMatTmp.po_code = Split(currentRow, "|")(1)
                            objMatTmp.po_date = Split(currentRow, "|")(2)
                            objMatTmp.invoice_code = Split(currentRow, "|")(3)
                            objMatTmp.invoice_date = Split(currentRow, "|")(4)

                            Dim full_materialcode As String = Split(currentRow, "|")(5)
                            ' A code with a dash after its first character is matched on the part
                            ' before the first dash, while the full text is kept as the extension.
                            ' For example, "A100-2" gives "A100" and "A100-2". A code without a
                            ' dash, or starting with one, is used whole for both.
                            If full_materialcode.IndexOf("-") > 0 Then
                                arr = full_materialcode.Split("-"c)
                                objMatTmp.material_code = arr(0).ToString
                                objMatTmp.material_code_ext = Split(currentRow, "|")(5)
                            Else
                                objMatTmp.material_code = Split(currentRow, "|")(5)
                                objMatTmp.material_code_ext = Split(currentRow, "|")(5)
                            End If

                            ' Any parse or index error, including quantity 0 in the division
                            ' below, leaves the loop through the Catch, which closes the file and
                            ' passes the error on before anything is imported.
                            qty_of_material = Convert.ToDecimal(Split(currentRow, "|")(6))
                            netPrice = Convert.ToDecimal(Split(currentRow, "|")(7))
                            vat_type_of_material = CInt(Split(currentRow, "|")(8))

                            objMatTmp.material_qty = qty_of_material
                            objMatTmp.material_netprice = netPrice
                            objMatTmp.material_vattype = vat_type_of_material

                            ' VAT is 7 percent of the net price. For example, with net price 100
                            ' and quantity 4: type 2 gives VAT 7 and unit price 107/4 = 26.75,
                            ' type 1 gives VAT 7 and unit price 25, and any other type gives VAT 0
                            ' and unit price 25.
                            If vat_type_of_material = 2 Then ' Include Vat

                                vat = (netPrice * 7) / 100
                                totalAll = netPrice + vat
                                objMatTmp.material_priceperunit = Format(((totalAll) / qty_of_material), "###0.000000")

                            ElseIf vat_type_of_material = 1 Then ' Not Vat

                                vat = (netPrice * 7) / 100
                                objMatTmp.material_priceperunit = Format(((netPrice) / qty_of_material), "###0.000000")

                            Else ' No Vat 
                                vat = 0
                                objMatTmp.material_priceperunit = Format(((netPrice) / qty_of_material), "###0.000000")

                            End If
                            objMatTmp.material_vat = vat

                            objMatTmp.vendor_code = Split(currentRow, "|")(9)
                            objMatTmp.vendor_name = Split(currentRow, "|")(10)

                            matList.Add(objMatTmp)

                        End If 'end of check first row 
                    End If 'constrol line end 
                    read_row = read_row + 1
                End While
            Catch fx As Exception
                objRead.Close()
                Throw
            End Try
            'Close file 
            objRead.Close()

            Dim vinto_query As New System.Text.StringBuilder
            Dim tblSearch As New DataTable
            Dim tblExecute As New DataTable
            ' A file with only a header line produces an empty list, and then no table is created
            ' or written.
            If matList.Count > 0 Then

                ' The batch number is escaped once and reused in every statement, because it tags
                ' this file's rows in the staging table and the log.
                Dim escapedBatchNumber As String = MySqlHelper.EscapeString(batchNumber.ToString())

                ' tableName is joined into the SQL unquoted, so it must be a valid table
                ' identifier. The table is kept between imports, and batch_no separates each
                ' file's rows.
                query = "Create Table IF NOT EXISTS " & tableName & "(batch_no NVARCHAR(50),po_no NVARCHAR(35), po_date NVARCHAR(20), invoice_no NVARCHAR(35)," & _
                            "invoice_date NVARCHAR(20), vendor_code NVARCHAR(20), vendor_name NVARCHAR(100), materialcode NVARCHAR(35)," & _
                            "materialcode_ext NVARCHAR(35), qty DECIMAL(18,6),priceperunit DECIMAL(18,6), vat DECIMAL(18,6), netprice DECIMAL(18,6)," & _
                            "vattype TINYINT(4));"
                objDB.sqlExecute(query, objCnn)

                ' Every row becomes its own semicolon-terminated INSERT. All of them are sent
                ' together as one batch of statements by the sqlExecute call below.
                For idx As Integer = 0 To matList.Count - 1
                    vinto_query.Append("insert into " & tableName & "(batch_no,po_no,po_date,invoice_no ,invoice_date,vendor_code,vendor_name,materialcode,materialcode_ext,qty,priceperunit,vat,netprice,vattype)")
                    vinto_query.Append("values('" & escapedBatchNumber & "','" & MySqlHelper.EscapeString(matList(idx).po_code) & "','" & MySqlHelper.EscapeString(matList(idx).po_date) & "'" & _
                                                                ",'" & MySqlHelper.EscapeString(matList(idx).invoice_code) & "','" & MySqlHelper.EscapeString(matList(idx).invoice_date) & _
                                                                "','" & MySqlHelper.EscapeString(matList(idx).vendor_code) & "'" & _
                                                                ",'" & MySqlHelper.EscapeString(matList(idx).vendor_name) & "','" & MySqlHelper.EscapeString(matList(idx).material_code) & _
                                                                "','" & MySqlHelper.EscapeString(matList(idx).material_code_ext) & _
                                                                "'," & matList(idx).material_qty & _
                                                                "," & matList(idx).material_priceperunit & "," & matList(idx).material_vat & "," & matList(idx).material_netprice & "," & matList(idx).material_vattype & ");")

                Next

                query = vinto_query.ToString
                objDB.sqlExecute(query, objCnn)

                ' The log table is created on first use. id is auto-numbered, and doc_status,
                ' documentid and documentshopid stay NULL until an invoice is resolved.
                query = "CREATE TABLE IF NOT EXISTS log_receivedocument(id INT NOT NULL AUTO_INCREMENT,batch_no nvarchar(100),file_name NVARCHAR(100), po_no NVARCHAR(35), po_date NVARCHAR(20), invoice_no NVARCHAR(35)," & _
                        "invoice_date NVARCHAR(20), vendor_code NVARCHAR(20), vendor_name NVARCHAR(100),amount DECIMAL(18,6),doc_status TINYINT(4),documentid INT(11),documentshopid INT(11), insetdate DATETIME,PRIMARY KEY(id));"
                objDB.sqlExecute(query, objCnn)

                ' Writes one log row per batch, PO, invoice and vendor group, with amount as the
                ' sum of the staged net prices. The status updates below match log rows by batch
                ' and invoice number only.
                query = "INSERT INTO log_receivedocument(batch_no,file_name,po_no,po_date,invoice_no,invoice_date,vendor_code,vendor_name,amount,insetdate)" & _
                            "SELECT '" & escapedBatchNumber & "','" & MySqlHelper.EscapeString(currentFileName.ToString()) & "',po_no,po_date,invoice_no,invoice_date,vendor_code,vendor_name,SUM(netprice) AS amount," & Utilitys.FormatDateTime(Date.Now) & " FROM " & tableName & " where batch_no='" & escapedBatchNumber & "' GROUP BY batch_no,po_no,po_date,invoice_no,invoice_date,vendor_code,vendor_name"
                objDB.sqlExecute(query, objCnn)

                ' Each distinct PO, invoice, invoice date and vendor combination is processed
                ' once. An invoice repeated with different PO or vendor values is visited once per
                ' combination.
                query = "select distinct po_no,invoice_no,invoice_date,vendor_code from " & tableName.ToString() & " where batch_no='" & escapedBatchNumber & "'"
                tblSearch = objDB.List(query, objCnn)

                Dim tmpinvdate As Date = Nothing
                Dim totalResult As New DataTable
                Dim total_record_material As Integer = 0
                Dim vendorid As Integer = 0
                Dim vendorgroupid As Integer = 0
                Dim vendorshopid As Integer = 0
                Dim GotoInsertDocument As Boolean = True

                If tblSearch.Rows.Count > 0 Then

                    For kk As Integer = 0 To tblSearch.Rows.Count - 1
                        ' Escaped here because the invoice number is used inside quoted literals
                        ' in several queries below.
                        Dim invoiceNo As String = MySqlHelper.EscapeString(tblSearch.Rows(kk).Item("invoice_no").ToString())

                        'Process Raw Date 
                        tmpinvdate = Date.Now
                        ' The document date is today's date with the time removed, not the invoice
                        ' date from the file. The file's invoice date only goes into the remark.
                        tmpinvdate = New Date(tmpinvdate.Year, Now.Month, Now.Day)

                        'Import document 
                        GotoInsertDocument = True

                        'Validate material code 
                        query = "SELECT COUNT(*)AS totalRecord FROM  " & tableName & "  mtp LEFT JOIN materials mm ON mtp.materialcode=mm.materialcode WHERE mtp.invoice_no='" & invoiceNo & "' and batch_no='" & escapedBatchNumber & "' and mm.materialid IS NULL"
                        ' Counts this invoice's staged lines whose material code has no row in
                        ' materials. A single unknown code blocks the whole invoice.
                        totalResult = objDB.List(query, objCnn)
                        total_record_material = totalResult.Rows(0).Item("totalRecord")
                        If total_record_material > 0 Then
                            'Material code not found 
                            query = "UPDATE log_receivedocument SET doc_status=" & status_document_missing_materialcode & ",documentid=" & newMaxDocID & ",documentshopid=" & shopId & " WHERE batch_no='" & escapedBatchNumber & "' and invoice_no='" & invoiceNo & "' and batch_no='" & escapedBatchNumber & "';"
                            objDB.sqlExecute(query, objCnn)
                            GotoInsertDocument = False
                        End If

                        If GotoInsertDocument Then
                            ' Any Document in status 1 or 2 with the same invoiceref counts as a
                            ' duplicate, whatever its shop. The log then points to the existing
                            ' document's ID and shop.
                            query = "SELECT COUNT(*)AS total,documentid,shopid FROM document WHERE documentstatus IN(1,2) AND invoiceref='" & invoiceNo & "'"
                            totalResult = objDB.List(query, objCnn)
                            total_record_material = totalResult.Rows(0).Item("total")
                            If total_record_material > 0 Then
                                'Duplicate invoice 
                                query = "UPDATE log_receivedocument SET doc_status=" & status_document_duplicate & ",documentid=" & totalResult.Rows(0).Item("documentid") & ",documentshopid=" & totalResult.Rows(0).Item("shopid") & " WHERE batch_no='" & escapedBatchNumber & "' and invoice_no='" & invoiceNo & "';"
                                objDB.sqlExecute(query, objCnn)
                                GotoInsertDocument = False
                            ElseIf validate_vendor Then

                                ' The vendor is checked only when validate_vendor is True. Only
                                ' then are vendorid, vendorgroupid and vendorshopid read from the
                                ' first vendor row found.
                                query = "SELECT * FROM vendors WHERE vendorcode='" & MySqlHelper.EscapeString(tblSearch.Rows(kk).Item("vendor_code").ToString()) & "'"
                                totalResult = objDB.List(query, objCnn)

                                If totalResult.Rows.Count > 0 Then
                                    vendorid = totalResult.Rows(0).Item("vendorid")
                                    vendorgroupid = totalResult.Rows(0).Item("vendorgroupid")
                                    vendorshopid = totalResult.Rows(0).Item("shopid")
                                Else
                                    'vendor not found in the system 
                                    query = "UPDATE log_receivedocument SET doc_status=" & status_document_missing_vendorcode & ",documentid=" & newMaxDocID & ",documentshopid=" & shopId & " WHERE batch_no='" & escapedBatchNumber & "' and invoice_no='" & invoiceNo & "';"
                                    objDB.sqlExecute(query, objCnn)
                                    GotoInsertDocument = False
                                End If


                            End If
                        End If

                        If GotoInsertDocument Then

                            ' The final condition on mt.IsDefault turns the join on
                            ' materialdocumenttypeunitsetting into a filter. Only lines whose
                            ' material has a default unit setting for document type 39 are
                            ' returned. If no line qualifies, no document is created and the log
                            ' status stays NULL.
                            query = "SELECT mtp.*,mm.materialid,mm.materialcode,mm.materialname,mm.UnitSmallID As baseUnit " & _
                                ",un.unitlargeid,un.unitsmallid,un.unitlargeratio,un.unitsmallratio,unl.unitlargename" & _
                                ",ROUND((mtp.qty/un.unitsmallratio),2)AS default_qty" & _
                                ",ROUND((mtp.priceperunit*un.unitsmallratio),2)AS default_priceperunit FROM   " & tableName & "   mtp " & _
                                " LEFT JOIN materials mm ON mtp.materialcode=mm.materialcode" & _
                                " LEFT JOIN unitsmall um ON mm.unitsmallid=um.unitsmallid" & _
                                " LEFT JOIN unitratio un ON um.unitsmallid=un.unitsmallid " & _
                                " LEFT JOIN unitlarge unl ON un.unitlargeid=unl.unitlargeid " & _
                                " LEFT JOIN materialdocumenttypeunitsetting mt on mm.MaterialID=mt.MaterialID and un.UnitLargeID=mt.SelectUnitLargeID and un.UnitSmallID=mt.UnitSmallID and mt.DocumentTypeID=39 " & _
                                " WHERE batch_no='" & escapedBatchNumber & "' and invoice_no='" & invoiceNo & "' and mt.IsDefault=1"
                            tblExecute = objDB.List(query, objCnn)

                            If tblExecute.Rows.Count > 0 Then

                                Dim msgError As String = ""
                                Dim material_id As Integer
                                Dim material_qty As Decimal
                                Dim material_priceperunit As Decimal
                                Dim material_vattype As Integer
                                Dim material_unit_large_id As Integer

                                Dim err As String = ""

                                ' A new direct receive-order document is prepared in newDocData.
                                ' Its header is then saved with today's date, the vendor values, a
                                ' remark built from PO number, invoice number and invoice date,
                                ' and the invoice number as the reference. If either step returns
                                ' False, this invoice is skipped with no log update.
                                If POModule.NewPODirectRODocument(POSInventoryPOROModule.POSInventoryPOROModule.DocumentTypeDirectReceiveOrder, shopId, newDocData, msgError) Then
                                    If POModule.SaveDirectRODocumentDataIntoDB(newDocData, shopId, tmpinvdate, vendorid, vendorgroupid, vendorshopid, "PO No. : " & tblSearch.Rows(kk).Item("po_no").ToString() & ",Invoice No. :" & tblSearch.Rows(kk).Item("invoice_no").ToString() & ",Invoice Date :" & tblSearch.Rows(kk).Item("invoice_date").ToString(), tblSearch.Rows(kk).Item("invoice_no").ToString(), msgError) Then

                                        For idm As Integer = 0 To tblExecute.Rows.Count - 1
                                            ' A line uses its large unit when a unit ratio row
                                            ' exists, and otherwise falls back to the material's
                                            ' small base unit.
                                            If Not IsDBNull(tblExecute.Rows(idm).Item("unitlargeid")) Then
                                                material_id = tblExecute.Rows(idm).Item("materialid")
                                                material_qty = tblExecute.Rows(idm).Item("qty")
                                                material_priceperunit = tblExecute.Rows(idm).Item("priceperunit")
                                                material_vattype = tblExecute.Rows(idm).Item("vattype")
                                                material_unit_large_id = tblExecute.Rows(idm).Item("unitlargeid")
                                            Else
                                                material_id = tblExecute.Rows(idm).Item("materialid")
                                                material_qty = tblExecute.Rows(idm).Item("qty")
                                                material_priceperunit = tblExecute.Rows(idm).Item("priceperunit")
                                                material_vattype = tblExecute.Rows(idm).Item("vattype")
                                                material_unit_large_id = tblExecute.Rows(idm).Item("baseUnit")
                                            End If

                                            ' Each line is added with the staged quantity and unit
                                            ' price and zero discounts. A failed line marks err
                                            ' but does not stop the loop, so the remaining lines
                                            ' are still tried.
                                            If Not POModule.AddDocDetailForRODocument(newDocData, material_id, material_qty, material_unit_large_id, material_priceperunit, 0, 0, material_vattype, msgError) Then
                                                err = "Flase"
                                            End If
                                        Next

                                        ' Approval runs only when every line has been added, and the
                                        ' log records the approved DocumentID. Otherwise its status
                                        ' stays NULL.
                                        If err = "" AndAlso POModule.ApprovePODocumentData(newDocData, msgError) Then
                                            query = "UPDATE log_receivedocument SET doc_status=" & status_document_import_success & ",documentid=" & newDocData.DocumentID & ",documentshopid=" & shopId & " WHERE batch_no='" & escapedBatchNumber & "' and invoice_no='" & invoiceNo & "';"
                                            objDB.sqlExecute(query, objCnn)
                                        End If

                                    End If
                                End If

                            End If
                        End If

                    Next


                End If ' End of import document

            End If

        End If

        Return newMaxDocID
    End Function

End Class
