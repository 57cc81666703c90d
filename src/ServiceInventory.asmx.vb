Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Security
Imports System.Web.Script.Services
Imports MySql.Data.MySqlClient
Imports CLRUtility


''' <summary>
''' Exposes inventory document actions as ASMX web methods: a permission check, purchase and receive
''' order approval, transfer approval and cancellation. The ScriptService attribute lets client
''' script call them and receive JSON. Each web method opens its own connection and builds a fresh
''' objInv and docData. It then checks the caller's credentials against staffpermission, loads the
''' document through LoadNewDocument, runs the matching objInv action and returns a ResultsData
''' serialized with objJSON. The helper methods below depend on those fields having been set by the
''' calling web method first.
''' </summary>
<System.Web.Script.Services.ScriptService()> <System.Web.Services.WebService(Namespace:="http://tempuri.org/")> <System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ServiceInventory
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Database helper used for every query in this class. List returns a DataTable for a SELECT,
    ''' sqlExecute runs statements that return no rows, and EstablishConnection supplies the
    ''' connection stored in objCnn.
    ''' </summary>
    Private objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Shared connection for the current call. Each web method replaces this initial instance with
    ''' EstablishConnection before any query and closes it before returning. Helpers such as
    ''' CheckPermisionDocument and the gen* functions use this field without opening or closing it
    ''' themselves.
    ''' </summary>
    Private objCnn As New MySql.Data.MySqlClient.MySqlConnection
    ''' <summary>
    ''' Document being worked on. Each web method assigns a new instance, and LoadNewDocument fills
    ''' it by passing it ByRef to objInv.LoadDocumentDetail. Later steps read the header,
    ''' DocDetailList and DocSummary from here.
    ''' </summary>
    Dim docData As POSInventoryPOROModule.Document_Data
    ''' <summary>
    ''' Inventory module built per web method from objDB, objCnn and the caller's staff, inventory
    ''' and language IDs. LoadNewDocument and every Approve, Cancel and Check helper call through
    ''' it, so they raise NullReferenceException if used before a web method has constructed it.
    ''' </summary>
    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' Culture used for date text. ApproveDocumentByStaff and each gen* function reassign it
    ''' (en-US, or th-TH in the four-argument genTextFormatForSysaria). Code that reads it after one
    ''' of those calls sees whatever culture that call left behind.
    ''' </summary>
    Dim InvC As Globalization.CultureInfo

    ''' <summary>
    ''' Serializer that turns each ResultsData result into the JSON string every web method returns.
    ''' </summary>
    Dim objJSON As New Web.Script.Serialization.JavaScriptSerializer

#Region "Inventory"

    ''' <summary>
    ''' Returns a fixed string and touches neither the database nor any field.
    ''' </summary>
    <WebMethod()> _
    Public Function Hellword() As String
        Return "Hellword"
    End Function


    ''' <summary>
    ''' Verifies that userName and password belong to a staff member whose role holds permissionId,
    ''' and reports the outcome as Status true or false in JSON. Unlike CheckPermisionDocument it
    ''' returns no staff ID and opens and closes the connection itself.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckPermision(permissionId As Integer, userName As String, password As String) As String
        Dim sqlTxt As String = ""
        Dim dt As New DataTable
        Dim ret As New ResultsData

        ' Assigns the shared field, so this request's connection is the one closed in the Finally
        ' below.
        objCnn = objDB.EstablishConnection

        ' The plain password is hashed with SHA1 through FormsAuthentication, and the resulting
        ' text is compared as-is with the staffpassword column in the query below.
        Dim passwordHash As String = FormsAuthentication.HashPasswordForStoringInConfigFile(password, "SHA1")

        ' A row comes back only when three conditions hold together: the staff code matches, the
        ' stored password equals the hash, and the staff's role has a staffpermission row for
        ' permissionId. Single quotes are removed from the user name before MySqlHelper escaping,
        ' so a code containing a quote never matches.
        sqlTxt = "SELECT * FROM staffpermission AS sp " &
                 "INNER JOIN staffs AS s ON sp.staffroleid=s.staffroleid  WHERE sp.permissionitemid=" & permissionId & " AND staffcode='" & MySqlHelper.EscapeString(userName.Replace("'", "")) & "' AND staffpassword='" & passwordHash & "'"
        Try
            ' Finally closes the connection even when List throws. There is no Catch, so such an
            ' exception leaves the web method rather than becoming a JSON error.
            dt = objDB.List(sqlTxt, objCnn)
        Finally
            objCnn.Close()
        End Try
        ' Any matching row grants the permission; the number of rows does not matter.
        If dt.Rows.Count > 0 Then
            ret.Status = True
            ret.ResultText = ""
        Else
            ret.Status = False
            ret.ResultText = "ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง."
        End If

        ' Only Status and ResultText are set; a denial carries the fixed message above.
        Return objJSON.Serialize(ret)
    End Function

    ''' <summary>
    ''' อนุมัติเอกสาร
    ''' </summary>
    <WebMethod()> _
    Public Function ApproveDocumentByStaff(txtUser As String, txtPass As String, StaffID As Integer, InvenID As Integer, LangID As Integer,
                                     DocumentID As Integer, DocumentShopID As Integer, doc_day As Integer, doc_month As Integer, doc_year As Integer, doc_hour As Integer, doc_minute As Integer, doc_note As String, doc_invoice As String) As String
        ' Approves a purchase order and, when the document is a purchase-order type, exports it to
        ' files. The order is: check Approve permission, load the document, reject an empty item
        ' list, save the caller's date, note and invoice, approve with ApproveDocument, then write
        ' the export files and a purchasedocument_log row. Export errors are logged with
        ' log_status 99 and leave the success result unchanged. Errors before the export surface
        ' as Status false with the exception message.
        objCnn = objDB.EstablishConnection
        InvC = New System.Globalization.CultureInfo("en-US")
        Dim sStatus As String = ""
        Dim ApproveStaffID As Integer
        Dim doc_date As Date
        Dim ret As New ResultsData
        ApproveStaffID = 0
        Dim FileLargeName As String = ""
        Dim txtFilename As String = ""
        Dim FileLargePath As String = ""
        Dim str_FolderNamefolder As String = ""
        Dim yearfolder As String = ""
        Dim ve_code As String = "Other"
        ' Current year as en-US digits; it is the first segment of the export folder, e.g.
        ' year/vendorcode.
        yearfolder = Now.Year.ToString(InvC)
        Try
            docData = New POSInventoryPOROModule.Document_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, StaffID, InvenID, LangID)

            Try
                ' Out-of-range parts, such as month 13 or day 31 in a 30-day month, make the
                ' constructor throw. doc_date then becomes Nothing, which for a Date is
                ' DateTime.MinValue, and that value is what SavePODocumentDataIntoDB receives.
                doc_date = New Date(doc_year, doc_month, doc_day, doc_hour, doc_minute, 0)
            Catch ex As Exception
                doc_date = Nothing
            End Try

            ' ApproveStaffID is filled from the staffid of the matching row. The approver recorded
            ' later is therefore the staff member whose credentials were entered, not the StaffID
            ' parameter used to build objInv.
            If (CheckPermisionDocument(PermissionID.Approve, txtUser, txtPass, ApproveStaffID)) Then
                '  Load เอกสารใหม่ พร้อมไฟล์เอกสาร
                If (LoadNewDocument(DocumentShopID, DocumentID, 0, 0, sStatus)) Then
                    ' A document with no detail lines is refused before anything is saved.
                    If (docData.DocDetailList.Count > 0) Then

                        ' Saves the loaded header values together with the caller's doc_date,
                        ' doc_note and doc_invoice before approval; sStatus is then handed on to
                        ' ApproveDocument, which sets the message shown on failure.
                        objInv.SavePODocumentDataIntoDB(docData, docData.DocumentInventoryID, docData.DocumentDate, docData.TermOfPayment, docData.CreditDay, doc_date, docData.VendorID, docData.VendorGroupID, docData.VendorGroupShopID, doc_note, doc_invoice, sStatus)

                        ' Delegates to ApprovePODocumentData with the staff ID from the permission
                        ' row; only a True result leads into the export.
                        If (ApproveDocument(docData, ApproveStaffID, sStatus)) Then
                            ret.Status = True
                            ret.ResultText = "อนุมัติเอกสารเรียบร้อยแล้ว"
                            Dim sqlNewDocLog As String = ""
                            Dim dtVendor As New DataTable
                            ' File export happens only for purchase-order documents; other types
                            ' return the success result with no files and no log row.
                            If docData.DocumentType = POSInventoryPOROModule.POSInventoryPOROModule.DocumentTypePurchaseOrder Then
                                ' Rows(0) assumes the vendor exists. If the query returns no rows,
                                ' the exception is caught by the outer Catch, which replaces the
                                ' success result with the error message even though
                                ' ApproveDocument has already returned True.
                                dtVendor = objDB.List("SELECT * FROM vendors WHERE vendorid=" & docData.VendorID, objCnn)

                                ' The folder is year/vendorcode, or year/Other when vendorcode is
                                ' NULL.
                                If Not IsDBNull(dtVendor.Rows(0).Item("vendorcode")) Then
                                    ve_code = dtVendor.Rows(0).Item("vendorcode")
                                    str_FolderNamefolder = yearfolder & "/" & ve_code
                                Else
                                    str_FolderNamefolder = yearfolder & "/" & ve_code
                                End If
                                ' Everything in this block is the export. Any exception here is
                                ' caught below and recorded in purchasedocument_log rather than
                                ' being reported to the caller.
                                Try
                                    Dim dtShop As New DataTable
                                    Dim dt_maxid As New DataTable
                                    Dim dtget_invoice As New DataTable
                                    Dim dt_configsys As New DataTable
                                    Dim int_Maxid As Integer = 0
                                    Dim str_StrMaxid As String = ""
                                    Dim str1 As String = ""
                                    Dim page As String = ""
                                    Dim page_po As String = ""
                                    Dim strAry As String()
                                    ' Shop row from productlevel; only Rows(0) is read later, for
                                    ' stockInventorycode, productlevelcode and productlevelname.
                                    dtShop = objDB.List("SELECT productlevelcode,ProductLevelName,stockInventorycode FROM productlevel WHERE productlevelid=" & docData.DocumentShopID, objCnn)
                                    ' The stored document row supplies documentnumber for the
                                    ' vendor 161 header.
                                    dtget_invoice = objDB.List("SELECT * FROM document WHERE documentid=" & docData.DocumentID & " AND shopid=" & docData.DocumentShopID, objCnn)
                                    ' Creates the log table on first use, so the MAX query below
                                    ' and the INSERT after each export have a table to work with.
                                    objDB.sqlExecute("CREATE TABLE IF NOT EXISTS  purchasedocument_log (id INT(11) NOT NULL AUTO_INCREMENT, supplier_id INT(11) NOT NULL,document_number NVARCHAR(100) NULL,documentid INT(11) NOT NULL DEFAULT '0',shopid INT(11) NOT NULL DEFAULT '0',file_location TEXT NULL,file_folder NVARCHAR(255) NULL, file_head NVARCHAR(100)NULL,file_details NVARCHAR(100) NULL,file_maxid INT(11) NOT NULL DEFAULT '0',log_status TINYINT(4)NOT NULL DEFAULT '0',log_date DATE NULL,log_updatedate DATETIME NULL,log_error TEXT NULL, PRIMARY KEY(id));", objCnn)
                                    ' Highest sequence already used today for this vendor. MAX
                                    ' over no rows still returns one row holding NULL, which is
                                    ' why each branch tests IsDBNull and starts at 1.
                                    dt_maxid = objDB.List("SELECT MAX(file_maxid)AS maxid FROM purchasedocument_log WHERE log_date=" & Utilitys.FormatDate(Now) & " and supplier_id=" & docData.VendorID, objCnn)
                                    ' Configuration row whose PropertyTextValue is parsed in the
                                    ' vendor 161 branch. Reading its Rows(0) there throws if the
                                    ' row is missing, and that ends in the error log entry.
                                    dt_configsys = objDB.List("SELECT *  FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=17 AND KeyID=1", objCnn)
                                    Dim sb As New System.Text.StringBuilder
                                    ' The vendor ID picks the export format. Vendor 161 gets a
                                    ' .reg header file plus a .dtl detail file. Vendors 59 and
                                    ' 100276 get a fixed-width text file from the four-argument
                                    ' genTextFormatForSysaria, and every other vendor gets the
                                    ' layout from genTextFormatForSysariaOther.
                                    Select Case docData.VendorID
                                        Case 161
                                            If Not IsDBNull(dt_maxid.Rows(0).Item("maxid")) Then
                                                ' The next sequence is one past today's highest, so
                                                ' each export for the same vendor on the same day
                                                ' gets a new number.
                                                int_Maxid = dt_maxid.Rows(0).Item("maxid") + 1
                                            Else
                                                int_Maxid = 1
                                            End If
                                            ' Adding 10000000 and assigning the sum to a String
                                            ' gives eight-digit text; Right 7 and then Right 4
                                            ' keep zero-padded tails. For example, int_Maxid 5
                                            ' gives "10000005", page "0000005" and page_po "0005".
                                            ' int_Maxid 12345 gives page "0012345" and page_po
                                            ' "2345", so page_po repeats after 9999 exports in a
                                            ' day.
                                            str_StrMaxid = int_Maxid + 10000000
                                            page = str_StrMaxid.ToString
                                            page = Strings.Right(page, 7)
                                            page_po = Strings.Right(page, 4)
                                            ' Both names share stockInventorycode, today's date as
                                            ' ddMMyy and page_po, and differ only in the .reg and
                                            ' .dtl extensions.
                                            FileLargeName = dtShop.Rows(0).Item("stockInventorycode") & Date.Now.ToString("ddMMyy", InvC) & "-" & page_po.ToString & ".reg"
                                            txtFilename = dtShop.Rows(0).Item("stockInventorycode") & Date.Now.ToString("ddMMyy", InvC) & "-" & page_po.ToString & ".dtl"
                                            ' Export folders live under the application's App_Data
                                            ' directory and are created on demand.
                                            FileLargePath = Server.MapPath("~/App_Data//" & str_FolderNamefolder)
                                            If Not IO.Directory.Exists(FileLargePath) Then
                                                System.IO.Directory.CreateDirectory(FileLargePath)
                                            End If
                                            Dim str_CtrlA As String = "      "
                                            Dim txt_strZPO As String = "      " & dtShop.Rows(0).Item("stockInventorycode")
                                            Dim DELIVERYLOCATIONSHORTNAME As String = ""
                                            Dim DELVDESC As String = ""
                                            Dim REFERENCE As String = ""
                                            Dim VEND_REPRESENTATIVE As String = ""
                                            Dim SHIPMENTREFERENCE As String = ""
                                            Dim TRANSPORTATIONCHARGES As String = ""
                                            Dim VendorID As String = "200"
                                            Dim str_substrLoc As String = ""
                                            ' PropertyTextValue is read as comma-separated
                                            ' key=value pairs, and only the value of the first
                                            ' pair is used. For example, "A=1234,B=9" gives
                                            ' strAry(0) "A=1234", strAry2(1) "1234" and
                                            ' str_substrLoc "      1234". Without a comma after
                                            ' the first character, str_substrLoc stays empty.
                                            If Not IsDBNull(dt_configsys.Rows(0).Item("PropertyTextValue")) Then
                                                str1 = dt_configsys.Rows(0).Item("PropertyTextValue")
                                                If str1.IndexOf(",") > 0 Then
                                                    strAry = str1.Split(",")
                                                    Dim strAry2 As String()
                                                    strAry2 = strAry(0).ToString.Split("=")
                                                    str_substrLoc = str_CtrlA & strAry2.GetValue(1).ToString
                                                End If
                                            End If
                                            ' Keeps the last four characters, so "      1234"
                                            ' becomes "1234" and an empty str_substrLoc leaves
                                            ' str_CtrlA empty. The six-space starting value is
                                            ' always replaced here.
                                            str_CtrlA = Strings.Right(str_substrLoc, 4)
                                            ' Right-aligns stockInventorycode in six characters:
                                            ' "AB12" becomes "  AB12", and a longer code keeps
                                            ' only its last six characters.
                                            txt_strZPO = Strings.Right(txt_strZPO, 6)
                                            DELIVERYLOCATIONSHORTNAME = page.ToString
                                            ' DELVDESC is the document date as ddMM followed by
                                            ' the last four characters of the stored
                                            ' documentnumber.
                                            DELVDESC = docData.DocumentDate.ToString("ddMM", InvC) & Strings.Right(dtget_invoice.Rows(0).Item("documentnumber"), 4)
                                            REFERENCE = docData.DocumentDate.ToString("yyyyMMdd", InvC)
                                            ' Notes longer than 16 characters are cut to 16, and
                                            ' shorter ones get 15 spaces appended; Left 15 below
                                            ' then trims the result. For example, the note "ABC"
                                            ' becomes "ABC" plus 15 spaces, and SHIPMENTREFERENCE
                                            ' receives "ABC" plus 12 spaces.
                                            If docData.DocumentNote.Length > 16 Then
                                                VEND_REPRESENTATIVE = docData.DocumentNote.Substring(0, 16)
                                            Else
                                                VEND_REPRESENTATIVE = docData.DocumentNote & "               "
                                            End If
                                            ' SHIPMENTREFERENCE is the due date as yyyyMMdd, a
                                            ' slash, then the first 15 characters of the padded
                                            ' note.
                                            SHIPMENTREFERENCE = docData.DueDate.ToString("yyyyMMdd", InvC) & "/" & Strings.Left(VEND_REPRESENTATIVE, 15)
                                            TRANSPORTATIONCHARGES = docData.InsertDate.ToString("yyyyMMdd", InvC)
                                            ' Builds one comma-separated header line. str_CtrlA,
                                            ' txt_strZPO, SHIPMENTREFERENCE and VendorID are in
                                            ' double quotes, empty fields appear as consecutive
                                            ' commas, and no newline is appended.
                                            sb.Append("""" & str_CtrlA & """,""" & txt_strZPO & """," & DELIVERYLOCATIONSHORTNAME.ToString() & "," & DELVDESC.ToString() & ",," & REFERENCE.ToString() & ",,," & """" & SHIPMENTREFERENCE & """" & ",,,,," & TRANSPORTATIONCHARGES.ToString() & ",""" & VendorID & """,,,,,")
                                            ' A StreamWriter given a path creates the file or
                                            ' overwrites an existing one, so a repeated name on
                                            ' the same day replaces the earlier file.
                                            Using sw As New System.IO.StreamWriter(FileLargePath & "\" & FileLargeName)
                                                sw.Write(sb.ToString)
                                            End Using

                                            sb = New System.Text.StringBuilder
                                            ' One line per detail item, each ending with
                                            ' vbNewLine. Every line repeats the header's
                                            ' str_CtrlA, txt_strZPO and page values, so lines in
                                            ' the two files carry the same keys.
                                            For i As Integer = 0 To docData.DocDetailList.Count - 1
                                                Dim txt_SKU As String = "       " & docData.DocDetailList(i).SupplierMaterialCode.ToString
                                                Dim txt_Unitqty As String = " CS"
                                                ' "###0" prints the amount with no decimals and
                                                ' rounds any fraction, e.g. 12.6 becomes "13".
                                                Dim num_qty As String = Format(docData.DocDetailList(i).Amount, "###0")
                                                ' Each detail line holds the quoted str_CtrlA and
                                                ' txt_strZPO, the page number, the quoted supplier
                                                ' material code behind seven spaces, the quoted unit
                                                ' " CS" and the rounded quantity, with empty fields
                                                ' as bare commas.
                                                sb.Append("""" & str_CtrlA & """,""" & txt_strZPO & """," & DELIVERYLOCATIONSHORTNAME.ToString() & ",""" & txt_SKU & """,,,""" & txt_Unitqty & """,," & num_qty & ",,,,,," & vbNewLine)
                                            Next
                                            Using sw2 As New System.IO.StreamWriter(FileLargePath & "\" & txtFilename)
                                                sw2.Write(sb.ToString)
                                            End Using
                                            ' Records the written files with log_status 0 and the
                                            ' sequence used. The next export for this vendor today
                                            ' reads this file_maxid through the MAX query.
                                            sqlNewDocLog = ("INSERT INTO purchasedocument_log(supplier_id,document_number,documentid,shopid,file_location,file_folder,file_head,file_details,file_maxid,log_status,log_date,log_updatedate)VALUES(" & docData.VendorID.ToString & ",'" & MySqlHelper.EscapeString(docData.DocumentNumber.ToString) & "'," & docData.DocumentID & "," & docData.DocumentShopID & ",'" & MySqlHelper.EscapeString(FileLargePath.ToString) & "','" & MySqlHelper.EscapeString(str_FolderNamefolder) & "','" & MySqlHelper.EscapeString(FileLargeName.ToString) & "','" & MySqlHelper.EscapeString(txtFilename.ToString) & "'," & int_Maxid & ",0," & Utilitys.FormatDate(Now) & "," & Utilitys.FormatDateTime(Now) & ");")
                                            objDB.sqlExecute(sqlNewDocLog, objCnn)
                                        ' For these vendors the file content comes from the
                                        ' four-argument genTextFormatForSysaria.
                                        Case 59, 100276
                                            If Not IsDBNull(dt_maxid.Rows(0).Item("maxid")) Then
                                                int_Maxid = dt_maxid.Rows(0).Item("maxid") + 1
                                            Else
                                                int_Maxid = 1
                                            End If
                                            ' Same sequence computation as the vendor 161 branch;
                                            ' int_Maxid is the value that goes into file_maxid of
                                            ' the log row.
                                            str_StrMaxid = int_Maxid + 10000000
                                            page = str_StrMaxid.ToString
                                            page = Strings.Right(page, 7)
                                            page_po = Strings.Right(page, 4)
                                            Dim invoice As String = ""
                                            Dim urecode As String = ""
                                            Dim pageraw As String = ""
                                            invoice = docData.DocumentNumber
                                            ' DocumentNumber must contain a "/"; otherwise
                                            ' strAry(1) throws and the export ends in the error
                                            ' log entry.
                                            strAry = invoice.Split("/")
                                            pageraw = Strings.Right(strAry(1), 4).PadRight(4, Char.MinValue)
                                            urecode = dtShop.Rows(0).Item("productlevelcode") & "PO" & pageraw
                                            ' Slashes are dropped from the document number, so
                                            ' "AB/0001" becomes "AB0001.txt"; both file columns of
                                            ' the log row get the same name.
                                            FileLargeName = docData.DocumentNumber.Replace("/", "") & ".txt"
                                            txtFilename = docData.DocumentNumber.Replace("/", "") & ".txt"
                                            FileLargePath = Server.MapPath("~/App_Data//" & str_FolderNamefolder)
                                            If Not IO.Directory.Exists(FileLargePath) Then
                                                System.IO.Directory.CreateDirectory(FileLargePath)
                                            End If
                                            Dim str_textFormat As String = ""
                                            ' Passes dtVendor so the fixed-width header can carry
                                            ' the vendor name and address lines.
                                            str_textFormat = genTextFormatForSysaria(docData, dtShop.Rows(0).Item("productlevelcode"), dtShop.Rows(0).Item("productlevelname"), dtVendor)

                                            ' FileMode.CreateNew throws if the file already
                                            ' exists, so exporting the same document number twice
                                            ' logs an error instead of overwriting. The text is
                                            ' written with code page 874 encoding.
                                            Using fs As New System.IO.FileStream(FileLargePath & "\" & FileLargeName, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write, System.IO.FileShare.None),
                                                  sw As New System.IO.StreamWriter(fs, System.Text.Encoding.GetEncoding(874))
                                                sw.Write(str_textFormat)
                                            End Using
                                            sqlNewDocLog = ("INSERT INTO purchasedocument_log(supplier_id,document_number,documentid,shopid,file_location,file_folder,file_head,file_details,file_maxid,log_status,log_date,log_updatedate)VALUES(" & docData.VendorID.ToString & ",'" & MySqlHelper.EscapeString(docData.DocumentNumber.ToString) & "'," & docData.DocumentID & "," & docData.DocumentShopID & ",'" & MySqlHelper.EscapeString(FileLargePath.ToString) & "','" & MySqlHelper.EscapeString(str_FolderNamefolder) & "','" & MySqlHelper.EscapeString(FileLargeName.ToString) & "','" & MySqlHelper.EscapeString(txtFilename.ToString) & "'," & int_Maxid & ",0," & Utilitys.FormatDate(Now) & "," & Utilitys.FormatDateTime(Now) & ");")
                                            objDB.sqlExecute(sqlNewDocLog, objCnn)
                                        ' For all other vendors, the file name replaces slashes
                                        ' with hyphens ("AB/0001" gives "AB-0001.txt") and the
                                        ' content comes from genTextFormatForSysariaOther.
                                        Case Else
                                            ' Same sequence computation as the other branches;
                                            ' int_Maxid goes into file_maxid.
                                            If Not IsDBNull(dt_maxid.Rows(0).Item("maxid")) Then
                                                int_Maxid = dt_maxid.Rows(0).Item("maxid") + 1
                                            Else
                                                int_Maxid = 1
                                            End If
                                            str_StrMaxid = int_Maxid + 10000000
                                            page = str_StrMaxid.ToString
                                            page = Strings.Right(page, 7)
                                            page_po = Strings.Right(page, 4)
                                            FileLargeName = docData.DocumentNumber.Replace("/", "-") & ".txt"
                                            txtFilename = docData.DocumentNumber.Replace("/", "-") & ".txt"
                                            FileLargePath = Server.MapPath("~/App_Data//" & str_FolderNamefolder)
                                            If Not IO.Directory.Exists(FileLargePath) Then
                                                System.IO.Directory.CreateDirectory(FileLargePath)
                                            End If
                                            Dim str_textFormatOther As String = ""
                                            str_textFormatOther = genTextFormatForSysariaOther(docData, dtShop.Rows(0).Item("productlevelcode"), dtShop.Rows(0).Item("productlevelname"))

                                            ' This StreamWriter overwrites any earlier file of the
                                            ' same name, unlike the CreateNew stream in the branch
                                            ' above.
                                            Using sw As New System.IO.StreamWriter(FileLargePath & "\" & FileLargeName)
                                                sw.Write(str_textFormatOther)
                                            End Using
                                            sqlNewDocLog = ("INSERT INTO purchasedocument_log(supplier_id,document_number,documentid,shopid,file_location,file_folder,file_head,file_details,file_maxid,log_status,log_date,log_updatedate)VALUES(" & docData.VendorID.ToString & ",'" & MySqlHelper.EscapeString(docData.DocumentNumber.ToString) & "'," & docData.DocumentID & "," & docData.DocumentShopID & ",'" & MySqlHelper.EscapeString(FileLargePath.ToString) & "','" & MySqlHelper.EscapeString(str_FolderNamefolder) & "','" & MySqlHelper.EscapeString(FileLargeName.ToString) & "','" & MySqlHelper.EscapeString(txtFilename.ToString) & "'," & int_Maxid & ",0," & Utilitys.FormatDate(Now) & "," & Utilitys.FormatDateTime(Now) & ");")
                                            objDB.sqlExecute(sqlNewDocLog, objCnn)
                                    End Select


                                Catch ex As Exception
                                    ' Failure log row: file_maxid 0, log_status 99 and the full
                                    ' exception text in log_error. The file columns hold whatever
                                    ' values had been set before the failure, and the success
                                    ' result already set above is left as it is.
                                    sqlNewDocLog = ("INSERT INTO purchasedocument_log(supplier_id,document_number,documentid,shopid,file_location,file_folder,file_head,file_details,file_maxid,log_status,log_date,log_updatedate,log_error)VALUES(" & docData.VendorID.ToString & ",'" & MySqlHelper.EscapeString(docData.DocumentNumber.ToString) & "'," & docData.DocumentID & "," & docData.DocumentShopID & ",'" & MySqlHelper.EscapeString(FileLargePath.ToString) & "','" & MySqlHelper.EscapeString(str_FolderNamefolder) & "','" & MySqlHelper.EscapeString(FileLargeName.ToString) & "','" & MySqlHelper.EscapeString(txtFilename.ToString) & "',0,99," & Utilitys.FormatDate(Now) & "," & Utilitys.FormatDateTime(Now) & ",'" & MySqlHelper.EscapeString(ex.ToString) & "');")
                                    objDB.sqlExecute(sqlNewDocLog, objCnn)
                                End Try
                            End If
                        Else
                            ' ApproveDocument failed; sStatus carries the message produced by the
                            ' inventory module.
                            ret.Status = False
                            ret.ResultText = sStatus.ToString
                        End If

                    Else
                        ret.Status = False
                        ret.ResultText = "!ระบบสามารถอนุมัติเอกสารที่ไม่มีรายการสินค้าในการสั่งซื้อได้ ตรวจสอบข้อมูลใหม่อีกครั้ง."
                    End If
                Else
                    ret.Status = False
                    ret.ResultText = sStatus.ToString
                End If
            Else
                ret.Status = False
                ret.ResultText = "ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง."
            End If

        Catch ex As Exception
            ' Any exception escaping the steps above, including ones raised after approval but
            ' outside the export block, becomes Status false with the exception message.
            ret.Status = False
            ret.ResultText = ex.Message
        End Try


        ' Exceptions inside the Try are caught, so this Close runs after them as well.
        objCnn.Close()
        Return objJSON.Serialize(ret)
    End Function

    <WebMethod()> _
    Public Function ApproveRODocumentByStaff(txtUser As String, txtPass As String, StaffID As Integer, InvenID As Integer, LangID As Integer,
                                             DocumentID As Integer, DocumentShopID As Integer, doc_day As Integer, doc_month As Integer, doc_year As Integer,
                                            doc_invoiceref As String, doc_invoicebeforevat As String, doc_invoicevat As String) As String
        ' Approves a receive order made from a purchase order and records its invoice. The invoice
        ' date is checked first, then Approve permission, the document load and the item count.
        ' After that the receive-order data and the invoice data are saved, and ApproveRODocument
        ' runs the date check and the final approval.
        objCnn = objDB.EstablishConnection


        Dim sStatus As String = ""
        Dim ApproveStaffID As Integer = 0
        Dim ret As New ResultsData

        Dim invoice_beforevat As Decimal
        Dim invoice_date As Date
        Dim invoice_vat As Decimal

        Try
            docData = New POSInventoryPOROModule.Document_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, StaffID, InvenID, LangID)

            '---- obtain parameter ---------
            invoice_beforevat = doc_invoicebeforevat
            ' The string parameters are converted to Decimal by implicit conversion. Text that is
            ' not a number throws, and the Catch reports it as Status false with the exception
            ' message.
            invoice_vat = doc_invoicevat

            ' An impossible date raises an exception here, which the Catch turns into the error
            ' result.
            invoice_date = New Date(doc_year, doc_month, doc_day)

            ' Only invoice dates later than today are refused; today itself passes because the
            ' comparison is against Now.Date.
            If (invoice_date > Now.Date) Then
                ret.Status = False
                ret.ResultText = "!! ตรวจสอบการเลือก InvoiceDate ใหม่อีกครั้ง ระบบไม่อนุญาตให้รับ Invoice ล่วงหน้าได้."
            Else
                If (CheckPermisionDocument(PermissionID.Approve, txtUser, txtPass, ApproveStaffID)) Then
                    '  Load เอกสารใหม่ พร้อมไฟล์เอกสาร
                    If (LoadNewDocument(DocumentShopID, DocumentID, 0, 0, sStatus)) Then
                        If (docData.DocDetailList.Count > 0) Then

                            ' The receive-order record is saved first, with the document's own
                            ' date and note plus the caller's invoice reference, then the invoice
                            ' amounts. Both run before ApproveRODocument, so the approval works on
                            ' the saved data.
                            objInv.SaveROFromPODocumentDataIntoDB(docData, docData.DocumentDate, docData.DocumentNote, doc_invoiceref, sStatus)
                            objInv.SaveInvoicePODataForRODocumentIntoDB(docData, invoice_date, invoice_beforevat, invoice_vat, sStatus)

                            ' ApproveRODocument receives the approver ID from the permission row
                            ' and fills sStatus when it refuses.
                            If (ApproveRODocument(docData, ApproveStaffID, sStatus)) Then
                                ret.Status = True
                                ret.ResultText = "อนุมัติเอกสารเรียบร้อยแล้ว"
                            Else
                                ret.Status = False
                                ret.ResultText = sStatus.ToString
                            End If
                        Else
                            ret.Status = False
                            ret.ResultText = "!ระบบสามารถอนุมัติเอกสารที่ไม่มีรายการสินค้าในการสั่งซื้อได้ ตรวจสอบข้อมูลใหม่อีกครั้ง."
                        End If
                    Else
                        ret.Status = False
                        ret.ResultText = sStatus.ToString
                    End If
                Else
                    ret.Status = False
                    ret.ResultText = "ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง."
                End If
            End If

        Catch ex As Exception
            ret.Status = False
            ret.ResultText = ex.Message
        End Try

        objCnn.Close()
        Return objJSON.Serialize(ret)
    End Function

    <WebMethod()> _
    Public Function ApproveROFromPODocumentByStaff(txtUser As String, txtPass As String, StaffID As Integer, InvenID As Integer, LangID As Integer,
                                             DocumentID As Integer, DocumentShopID As Integer) As String
        ' Same flow as ApproveRODocumentByStaff but without the invoice date check and without
        ' saving receive-order or invoice data. It approves the loaded document as it already
        ' stands.
        objCnn = objDB.EstablishConnection

        Dim sStatus As String = ""
        Dim ApproveStaffID As Integer = 0
        Dim ret As New ResultsData

        Try
            docData = New POSInventoryPOROModule.Document_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, StaffID, InvenID, LangID)


            If (CheckPermisionDocument(PermissionID.Approve, txtUser, txtPass, ApproveStaffID)) Then
                '  Load เอกสารใหม่ พร้อมไฟล์เอกสาร
                If (LoadNewDocument(DocumentShopID, DocumentID, 0, 0, sStatus)) Then
                    If (docData.DocDetailList.Count > 0) Then

                        If (ApproveRODocument(docData, ApproveStaffID, sStatus)) Then
                            ret.Status = True
                            ret.ResultText = "อนุมัติเอกสารเรียบร้อยแล้ว"
                        Else
                            ret.Status = False
                            ret.ResultText = sStatus.ToString
                        End If
                    Else
                        ret.Status = False
                        ret.ResultText = "!ระบบสามารถอนุมัติเอกสารที่ไม่มีรายการสินค้าในการสั่งซื้อได้ ตรวจสอบข้อมูลใหม่อีกครั้ง."
                    End If
                Else
                    ret.Status = False
                    ret.ResultText = sStatus.ToString
                End If
            Else
                ret.Status = False
                ret.ResultText = "ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง."
            End If

        Catch ex As Exception
            ret.Status = False
            ret.ResultText = ex.Message
        End Try

        objCnn.Close()
        Return objJSON.Serialize(ret)
    End Function

    ''' <summary>
    ''' Approves a receive order created from a transfer. CheckApproveDateDocument works out the
    ''' date to approve with, and ApproveROFromTransferDocumentData is called only when that check
    ''' succeeds. resultText carries the message from whichever step failed.
    ''' </summary>
    Public Function ApproveROFromTransferDocument(ByRef docData As POSInventoryPOROModule.Document_Data, staffId As Integer, ByRef resultText As String) As Boolean
        Dim NewDocumentDate As DateTime

        If (CheckApproveDateDocument(docData, NewDocumentDate, resultText)) Then
            If (objInv.ApproveROFromTransferDocumentData(docData, NewDocumentDate, staffId, resultText)) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same pattern as ApproveROFromTransferDocument but calls ApproveTransferDocumentData; both
    ''' transfer web methods use it.
    ''' </summary>
    Public Function ApproveTransferDocument(ByRef docData As POSInventoryPOROModule.Document_Data, staffId As Integer, ByRef resultText As String) As Boolean
        Dim NewDocumentDate As DateTime

        If (CheckApproveDateDocument(docData, NewDocumentDate, resultText)) Then
            If (objInv.ApproveTransferDocumentData(docData, NewDocumentDate, staffId, resultText)) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    <WebMethod()> _
    Public Function ApproveROFromTransferDocumentByStaff(txtUser As String, txtPass As String, StaffID As Integer, InvenID As Integer, LangID As Integer,
                                            DocumentID As Integer, DocumentShopID As Integer) As String
        ' Web entry for approving a receive order from a transfer. Apart from the helper it calls
        ' and its empty-document message, it follows the permission, load and item-count steps of
        ' the other approve methods.
        objCnn = objDB.EstablishConnection

        Dim sStatus As String = ""
        Dim ApproveStaffID As Integer = 0
        Dim ret As New ResultsData

        Try
            docData = New POSInventoryPOROModule.Document_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, StaffID, InvenID, LangID)
            If (CheckPermisionDocument(PermissionID.Approve, txtUser, txtPass, ApproveStaffID)) Then
                '  Load เอกสารใหม่ พร้อมไฟล์เอกสาร
                If (LoadNewDocument(DocumentShopID, DocumentID, 0, 0, sStatus)) Then
                    If (docData.DocDetailList.Count > 0) Then

                        If (ApproveROFromTransferDocument(docData, ApproveStaffID, sStatus)) Then
                            ret.Status = True
                            ret.ResultText = "อนุมัติเอกสารเรียบร้อยแล้ว"
                        Else
                            ret.Status = False
                            ret.ResultText = sStatus.ToString
                        End If
                    Else
                        ret.Status = False
                        ret.ResultText = "!ระบบไม่สามารถอนุมัติเอกสารได้"
                    End If
                Else
                    ret.Status = False
                    ret.ResultText = sStatus.ToString
                End If
            Else
                ret.Status = False
                ret.ResultText = "ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง."
            End If

        Catch ex As Exception
            ret.Status = False
            ret.ResultText = ex.Message
        End Try

        objCnn.Close()
        Return objJSON.Serialize(ret)
    End Function

    <WebMethod()> _
    Public Function ApproveTransferDocumentByStaff(txtUser As String, txtPass As String, StaffID As Integer, InvenID As Integer,
                                                   LangID As Integer, DocumentID As Integer, DocumentShopID As Integer) As String
        ' Approves a transfer document after checking stock. With enough stock it approves
        ' directly. Otherwise approval still goes ahead when the document type is
        ' DocumentTypeTransferWithoutStock or the AllowTranferWhenNoMaterialInStock property is 2,
        ' and is refused in all other cases.
        objCnn = objDB.EstablishConnection

        Dim sStatus As String = ""
        Dim ApproveStaffID As Integer = 0
        Dim ret As New ResultsData
        Dim dt As New DataTable
        Dim sql As String = ""
        ' The setting starts at 2 (allow), so an empty property table keeps transfers allowed. If
        ' the query itself throws, the Catch sets 1 and transfers without stock are refused.
        Dim AllowTranferWhenNoMaterialInStock As Integer = 2 ' 1- Not Allow ,2-allow,default allow
        sql = "select AllowTranferWhenNoMaterialInStock from property"
        Try
            dt = objDB.List(sql, objCnn)
            If (dt.Rows.Count > 0) Then
                ' The first row's value replaces the default; the query has no WHERE, so with
                ' several rows only the first counts.
                AllowTranferWhenNoMaterialInStock = dt.Rows(0).Item("AllowTranferWhenNoMaterialInStock")
            End If
        Catch ex As Exception
            AllowTranferWhenNoMaterialInStock = 1
        End Try

        Try
            docData = New POSInventoryPOROModule.Document_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, StaffID, InvenID, LangID)
            If (CheckPermisionDocument(PermissionID.Approve, txtUser, txtPass, ApproveStaffID)) Then
                Dim dtMaterialInStock As New List(Of POSInventoryPOROModule.MaterialTransferAndCurrentAmount_Data)
                '  Load เอกสารใหม่ พร้อมไฟล์เอกสาร

                If (LoadNewDocument(DocumentShopID, DocumentID, 0, 0, sStatus)) Then
                    If (docData.DocDetailList.Count > 0) Then

                        ' A True result here approves without consulting the property or the
                        ' document type.
                        If (CheckMaterialInSockForTransfer(docData, dtMaterialInStock)) Then
                            If (Not ApproveTransferDocument(docData, ApproveStaffID, sStatus)) Then
                                ret.Status = False
                                ' Single quotes are removed from the module's message before it
                                ' goes into the JSON result.
                                ret.ResultText = sStatus.ToString.Replace("'", "")
                            Else
                                ret.Status = True
                                ret.ResultText = "อนุมัติเอกสารเรียบร้อยแล้ว"
                            End If
                        Else
                            ' Or evaluates both sides; either the no-stock document type or
                            ' setting 2 is enough to approve despite missing stock.
                            If (docData.DocumentType = POSInventoryPOROModule.POSInventoryPOROModule.DocumentTypeTransferWithoutStock Or AllowTranferWhenNoMaterialInStock = 2) Then
                                If (Not ApproveTransferDocument(docData, ApproveStaffID, sStatus)) Then
                                    ret.Status = False
                                    ret.ResultText = sStatus.ToString.Replace("'", "")
                                Else
                                    ret.Status = True
                                    ret.ResultText = "อนุมัติเอกสารเรียบร้อยแล้ว"
                                End If
                            Else
                                ret.Status = False
                                ret.ResultText = "มีรหัสวัตถุบางรายการไม่เพียงพอ กรุณาตรวจสอบที่สต๊อก"
                            End If

                        End If
                    Else
                        ret.Status = False
                        ret.ResultText = "!ระบบสามารถอนุมัติเอกสารที่ไม่มีรายการสินค้าโอนย้ายได้ ตรวจสอบข้อมูลใหม่อีกครั้ง."
                    End If
                Else
                    ret.Status = False
                    ret.ResultText = sStatus.ToString
                End If
            Else
                ret.Status = False
                ret.ResultText = "ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง."
            End If

        Catch ex As Exception
            ret.Status = False
            ret.ResultText = ex.Message
        End Try

        objCnn.Close()
        Return objJSON.Serialize(ret)
    End Function
    <WebMethod()> _
    Public Function ApproveTransferOutDocumentByStaff(txtUser As String, txtPass As String, StaffID As Integer, InvenID As Integer,
                                                   LangID As Integer, DocumentID As Integer, DocumentShopID As Integer) As String
        ' Same logic as ApproveTransferDocumentByStaff, with its own empty-document message and
        ' ResultsData.Action set when stock is short and approval is refused.
        objCnn = objDB.EstablishConnection

        Dim sStatus As String = ""
        Dim ApproveStaffID As Integer = 0
        Dim ret As New ResultsData
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim AllowTranferWhenNoMaterialInStock As Integer = 2 ' 1- Not Allow ,2-allow,default allow
        sql = "select AllowTranferWhenNoMaterialInStock from property"
        Try
            dt = objDB.List(sql, objCnn)
            If (dt.Rows.Count > 0) Then
                AllowTranferWhenNoMaterialInStock = dt.Rows(0).Item("AllowTranferWhenNoMaterialInStock")
            End If
        Catch ex As Exception
            AllowTranferWhenNoMaterialInStock = 1
        End Try

        Try
            docData = New POSInventoryPOROModule.Document_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, StaffID, InvenID, LangID)
            If (CheckPermisionDocument(PermissionID.Approve, txtUser, txtPass, ApproveStaffID)) Then
                Dim dtMaterialInStock As New List(Of POSInventoryPOROModule.MaterialTransferAndCurrentAmount_Data)
                '  Load เอกสารใหม่ พร้อมไฟล์เอกสาร

                If (LoadNewDocument(DocumentShopID, DocumentID, 0, 0, sStatus)) Then
                    If (docData.DocDetailList.Count > 0) Then

                        If (CheckMaterialInSockForTransfer(docData, dtMaterialInStock)) Then
                            If (Not ApproveTransferDocument(docData, ApproveStaffID, sStatus)) Then
                                ret.Status = False
                                ret.ResultText = sStatus.ToString.Replace("'", "")
                            Else
                                ret.Status = True
                                ret.ResultText = "อนุมัติเอกสารเรียบร้อยแล้ว"
                            End If
                        Else
                            If (docData.DocumentType = POSInventoryPOROModule.POSInventoryPOROModule.DocumentTypeTransferWithoutStock Or AllowTranferWhenNoMaterialInStock = 2) Then
                                If (Not ApproveTransferDocument(docData, ApproveStaffID, sStatus)) Then
                                    ret.Status = False
                                    ret.ResultText = sStatus.ToString.Replace("'", "")
                                Else
                                    ret.Status = True
                                    ret.ResultText = "อนุมัติเอกสารเรียบร้อยแล้ว"
                                End If
                            Else
                                ret.Status = False
                                ret.ResultText = "มีรหัสวัตถุบางรายการไม่เพียงพอ กรุณาตรวจสอบที่สต๊อก"
                                ' This is the only place in this class that sets Action; every
                                ' other result leaves it at its default.
                                ret.Action = 1
                            End If

                        End If
                    Else
                        ret.Status = False

                        ret.ResultText = "!ระบบไม่สามารถอนุมัติเอกสารที่ไม่มีรายการสินค้าในเอกสารโอนย้ายได้ ตรวจสอบข้อมูลใหม่อีกครั้ง."
                    End If
                Else
                    ret.Status = False
                    ret.ResultText = sStatus.ToString
                End If
            Else
                ret.Status = False
                ret.ResultText = "ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง."
            End If

        Catch ex As Exception
            ret.Status = False
            ret.ResultText = ex.Message
        End Try

        objCnn.Close()
        Return objJSON.Serialize(ret)
    End Function


    <WebMethod()> _
    Public Function CancelDocumentByStaff(txtUser As String, txtPass As String, StaffID As Integer, InvenID As Integer, LangID As Integer,
                                     DocumentID As Integer, DocumentShopID As Integer) As String
        ' Cancels a document after checking the Cancel permission rather than Approve. Unlike the
        ' approve methods, it does not require the document to have detail items.
        objCnn = objDB.EstablishConnection

        Dim sStatus As String = ""
        Dim ApproveStaffID As Integer = 0
        Dim ret As New ResultsData

        Try
            docData = New POSInventoryPOROModule.Document_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, StaffID, InvenID, LangID)
            If (CheckPermisionDocument(PermissionID.Cancel, txtUser, txtPass, ApproveStaffID)) Then
                '  Load เอกสารใหม่ พร้อมไฟล์เอกสาร
                If (LoadNewDocument(DocumentShopID, DocumentID, 0, 0, sStatus)) Then
                    ' CancelDocment receives ApproveStaffID, the staff member whose credentials
                    ' passed the Cancel check.
                    If (CancelDocment(docData, ApproveStaffID, sStatus)) Then
                        ret.Status = True
                        ret.ResultText = "ยกเลิกเอกสารเรียบร้อยแล้ว"
                    Else
                        ret.Status = False
                        ret.ResultText = sStatus.ToString
                    End If
                Else
                    ret.Status = False
                    ret.ResultText = sStatus.ToString
                End If
            Else
                ret.Status = False
                ret.ResultText = "ตรวจสอบสิทธิที่ใช้งานการยกเลิกเอกสารใหม่อีกครั้ง."
            End If

        Catch ex As Exception
            ret.Status = False
            ret.ResultText = ex.Message
        End Try

        objCnn.Close()
        Return objJSON.Serialize(ret)
    End Function

    ''' <summary>
    ''' Returns objInv.CancelDocument's result, with the module's message in resultText.
    ''' </summary>
    Public Function CancelDocment(ByRef docData As POSInventoryPOROModule.Document_Data, staffId As Integer, ByRef resultText As String) As Boolean
        If (objInv.CancelDocument(docData, staffId, resultText)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Approves a purchase order through ApprovePODocumentData without the date check that the
    ''' receive-order and transfer helpers perform.
    ''' </summary>
    Public Function ApproveDocument(ByRef docData As POSInventoryPOROModule.Document_Data, staffId As Integer, ByRef resultText As String) As Boolean
        If (objInv.ApprovePODocumentData(docData, staffId, resultText)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' CheckApproveDateDocument settles the approval date first, and ApproveROFromPODocumentData is
    ''' called only when that check passes.
    ''' </summary>
    Public Function ApproveRODocument(ByRef docData As POSInventoryPOROModule.Document_Data, staffId As Integer, ByRef resultText As String) As Boolean
        Dim NewDocumentDate As DateTime

        If (CheckApproveDateDocument(docData, NewDocumentDate, resultText)) Then
            If (objInv.ApproveROFromPODocumentData(docData, NewDocumentDate, staffId, resultText)) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads document DocID of shop ShopID into the docData field, passed ByRef, with 0 for both
    ''' old IDs and False for the flag. Callers must have set docData and objInv beforehand;
    ''' resultText gets the module's message when loading fails.
    ''' </summary>
    Public Function LoadNewDocument(ShopID As Integer, DocID As Integer, oldShopID As Integer, oldDocID As Integer, ByRef resultText As String) As Boolean
        If (objInv.LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docData, resultText)) Then

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs the same credential and permission query as CheckPermision, but uses the connection
    ''' already set in objCnn without closing it. The matched staff member's ID is returned through
    ''' approveStaffId.
    ''' </summary>
    Public Function CheckPermisionDocument(permissionId As PermissionID, userName As String, password As String, ByRef approveStaffId As Integer) As Boolean
        Dim sqlTxt As String = ""
        Dim dt As New DataTable

        Dim passwordHash As String = FormsAuthentication.HashPasswordForStoringInConfigFile(password, "SHA1")

        sqlTxt = "SELECT * FROM staffpermission AS sp " &
                 "INNER JOIN staffs AS s ON sp.staffroleid=s.staffroleid  WHERE sp.permissionitemid=" & permissionId & " AND staffcode='" & MySqlHelper.EscapeString(userName.Replace("'", "")) & "' AND staffpassword='" & passwordHash & "'"
        dt = objDB.List(sqlTxt, objCnn)
        If (dt.Rows.Count > 0) Then
            ' With several matching rows, the staffid of the first is used; approveStaffId is left
            ' untouched when nothing matches.
            approveStaffId = dt.Rows(0).Item("staffid")
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Asks the inventory module whether the document may be approved now and which date to use. On
    ''' failure newDocumentDate is reset to the document's own date and False is returned. On
    ''' success the date chosen by the module is kept, since both branches below leave the same
    ''' value.
    ''' </summary>
    Public Function CheckApproveDateDocument(ByRef docData As POSInventoryPOROModule.Document_Data, ByRef newDocumentDate As DateTime, ByRef resultText As String) As Boolean
        If Not (objInv.Document_CheckValidDateForApproveDocument(docData, newDocumentDate, resultText)) Then
            newDocumentDate = docData.DocumentDate
            Return False
        Else
            If (docData.DocumentDate = newDocumentDate) Then
                newDocumentDate = docData.DocumentDate
            Else
                newDocumentDate = newDocumentDate
            End If

            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the stock-check result and passes the per-material list back through
    ''' dtMaterialInStock.
    ''' </summary>
    Public Function CheckMaterialInSockForTransfer(docData As POSInventoryPOROModule.Document_Data, ByRef dtMaterialInStock As List(Of POSInventoryPOROModule.MaterialTransferAndCurrentAmount_Data)) As Boolean
        If (objInv.CheckMaterialInStockEnoughForTransferDocument(docData, dtMaterialInStock)) Then
            Return True
        Else
            Return False
        End If
    End Function

#Region "Start Xml to Text "
    ''' <summary>
    ''' Reads an XML file into a DataSet with DTD processing prohibited and no resolver, so no DTD
    ''' or external resource is fetched. File.OpenText runs before the Try, so a missing file throws
    ''' to the caller, while a parse error returns Nothing; the reader is closed in Finally in both
    ''' cases.
    ''' </summary>
    Function convertXMLFileToDataset(ByVal pathfile As String) As DataSet
        Dim ds As New DataSet
        Dim xmlSReader As System.IO.StreamReader
        xmlSReader = System.IO.File.OpenText(pathfile)
        Try
            Dim xmlSettings As New System.Xml.XmlReaderSettings
            xmlSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            xmlSettings.XmlResolver = Nothing
            ds.ReadXml(System.Xml.XmlReader.Create(xmlSReader, xmlSettings))
            Return ds
        Catch ex As Exception
            Return Nothing
        Finally
            xmlSReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds a purchase-order XML string: a po_header block from the document, company and
    ''' approver data, then one po_item per detail line. Dates use yyyy-MM-dd in en-US.
    ''' </summary>
    Function genXMLFormat(ByVal docData As POSInventoryPOROModule.Document_Data, ByVal shop_code As String) As String
        Dim sb As New System.Text.StringBuilder
        InvC = New System.Globalization.CultureInfo("en-US")
        Dim docDate As String = ""
        Dim dueDate As String = ""
        Dim companyData As New ClsWebInventory.Company_Data
        Dim deliveryname As String = ""
        Dim deliveryphone As String = ""
        Dim deliveryfax As String = ""
        Dim deliverycity As String = ""
        Dim deliveryprovice As String = ""
        Dim deliveryzipcode As String = ""
        Dim approvebystaff As String = ""
        Dim approvebydate As String = ""

        docDate = docData.DocumentDate.ToString("yyyy-MM-dd", InvC)
        dueDate = docData.DueDate.ToString("yyyy-MM-dd", InvC)

        ' The approval date uses the same format; the approver's name is looked up below by
        ' ApproveDocStaffID.
        approvebydate = docData.ApproveDate.ToString("yyyy-MM-dd", InvC)

        Dim msg As String = ""

        ' Company details come from CompanyInfo for the document's shop; when that returns False,
        ' every delivery field stays an empty string.
        If (ClsWebInventory.Company.CompanyInfo(objDB, objCnn, docData.DocumentShopID, 2, companyData, msg)) Then
            deliveryname = companyData.DeliveryName
            ' delivery_address receives the two delivery address lines joined by a space,
            ' replacing the DeliveryName value assigned just before.
            deliveryname = companyData.DeliveryAddress1 & " " & companyData.DeliveryAddress2
            deliverycity = companyData.DeliveryCity
            deliveryprovice = companyData.DeliveryProvince
            deliveryzipcode = companyData.DeliveryZipCode
            deliveryphone += companyData.DeliveryTelephone
            deliveryfax += companyData.DeliveryFax
        End If

        Dim staffData As New ClsWebInventory.Staff_Data
        ' The approver's name is first and last name separated by two spaces, and stays empty when
        ' StaffInfo returns False.
        If (ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, docData.ApproveDocStaffID, staffData, msg)) Then
            approvebystaff = staffData.StaffFirstName & "  " & staffData.StaffLastName
        End If

        sb.Append("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine)
        sb.Append("<order>" & vbNewLine)
        sb.Append("<po_header>" & vbNewLine)
        sb.Append(vbTab & "<shop_code>" & shop_code & "</shop_code>" & vbNewLine)
        sb.Append(vbTab & "<document_number>" & docData.DocumentNumber & "</document_number>" & vbNewLine)
        sb.Append(vbTab & "<document_date>" & docDate & "</document_date>" & vbNewLine)

        sb.Append(vbTab & "<delivery_address>" & deliveryname & "</delivery_address>" & vbNewLine)
        sb.Append(vbTab & "<delivery_city>" & deliverycity & "</delivery_city>" & vbNewLine)
        sb.Append(vbTab & "<delivery_province>" & deliveryprovice & "</delivery_province>" & vbNewLine)
        sb.Append(vbTab & "<delivery_zipcode>" & deliveryzipcode & "</delivery_zipcode>" & vbNewLine)
        sb.Append(vbTab & "<delivery_phone>" & deliveryphone & "</delivery_phone>" & vbNewLine)
        sb.Append(vbTab & "<delivery_fax>" & deliveryfax & "</delivery_fax>" & vbNewLine)

        sb.Append(vbTab & "<delivery_date>" & dueDate & "</delivery_date>" & vbNewLine)
        sb.Append(vbTab & "<delivery_time>" & docData.DueDate.ToString("HH:mm:ss", InvC) & "</delivery_time>" & vbNewLine)

        sb.Append(vbTab & "<subtotal>" & Format(docData.DocSummary.SubTotal, "###0.00") & "</subtotal>" & vbNewLine)
        sb.Append(vbTab & "<discount>" & Format(docData.DocSummary.Discount, "###0.00") & "</discount>" & vbNewLine)
        sb.Append(vbTab & "<netprice>" & Format(docData.DocSummary.NetPrice, "###0.00") & "</netprice>" & vbNewLine)
        sb.Append(vbTab & "<total_vat>" & Format(docData.DocSummary.TotalVAT, "###0.00") & "</total_vat>" & vbNewLine)
        sb.Append(vbTab & "<grandtotal>" & Format(docData.DocSummary.GrandTotal, "###0.00") & "</grandtotal>" & vbNewLine)

        ' Only the note and material names pass through SecurityElement.Escape, which replaces &,
        ' <, >, quotes and apostrophes with entities; all other values are inserted as they are.
        sb.Append(vbTab & "<remark>" & System.Security.SecurityElement.Escape(docData.DocumentNote) & "</remark>" & vbNewLine)
        sb.Append(vbTab & "<approve_by>" & approvebystaff & "</approve_by>" & vbNewLine)
        sb.Append(vbTab & "<approve_date>" & approvebydate & "</approve_date>" & vbNewLine)
        sb.Append("</po_header>" & vbNewLine)

        sb.Append("<po_items>" & vbNewLine)

        For i As Integer = 0 To docData.DocDetailList.Count - 1

            ' item_number counts from 1 in DocDetailList order.
            sb.Append(vbTab & "<po_item item_number=""" & i + 1 & """>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_code>" & docData.DocDetailList(i).SupplierMaterialCode & "</product_code>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_name>" & System.Security.SecurityElement.Escape(docData.DocDetailList(i).MaterialName) & "</product_name>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_qty>" & Format(docData.DocDetailList(i).Amount, "###0.00") & "</product_qty>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_priceperunit>" & docData.DocDetailList(i).PricePerUnit & "</product_priceperunit>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_unit>" & docData.DocDetailList(i).UnitName & "</product_unit>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_discount>" & Format(docData.DocDetailList(i).MaterialDiscount, "###0.00") & "</product_discount>" & vbNewLine)

            Dim vat_type As String = ""
            ' VAT types 0, 1 and 2 map to N, E and V; any other value leaves the element empty.
            Select Case docData.DocDetailList(i).MaterialVATType
                Case 0
                    vat_type = "N"
                Case 1
                    vat_type = "E"
                Case 2
                    vat_type = "V"
            End Select

            sb.Append(vbTab & vbTab & "<product_vattype>" & vat_type & "</product_vattype>" & vbNewLine)
            ' For VAT type 2 the net price element includes the line VAT, so MaterialNetPrice 100
            ' and MaterialVAT 7 give "107.00". Other types show the net price alone.
            If docData.DocDetailList(i).MaterialVATType = 2 Then
                sb.Append(vbTab & "<product_netprice>" & Format((docData.DocDetailList(i).MaterialNetPrice + docData.DocDetailList(i).MaterialVAT), "###0.00") & "</product_netprice>" & vbNewLine)
            Else
                sb.Append(vbTab & vbTab & "<product_netprice>" & Format(docData.DocDetailList(i).MaterialNetPrice, "###0.00") & "</product_netprice>" & vbNewLine)
            End If
            sb.Append(vbTab & "</po_item>" & vbNewLine)
        Next

        sb.Append("</po_items>" & vbNewLine)
        sb.Append("</order>")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Three-argument overload. It emits the same tagged header and item lines as genXMLFormat but
    ''' with yyMMdd dates, and starts at shop_code without the XML declaration or the opening order
    ''' and po_header tags. ApproveDocumentByStaff calls the four-argument overload instead.
    ''' </summary>
    Function genTextFormatForSysaria(ByVal docData As POSInventoryPOROModule.Document_Data, ByVal shop_code As String, ByVal shop_name As String) As String
        Dim sb As New System.Text.StringBuilder
        InvC = New System.Globalization.CultureInfo("en-US")
        Dim docDate As String = ""
        Dim dueDate As String = ""
        Dim companyData As New ClsWebInventory.Company_Data
        Dim deliveryname As String = ""
        Dim deliveryphone As String = ""
        Dim deliveryfax As String = ""
        Dim deliverycity As String = ""
        Dim deliveryprovice As String = ""
        Dim deliveryzipcode As String = ""
        Dim approvebystaff As String = ""
        Dim approvebydate As String = ""
        Dim str_hdrinf As String = ""
        Dim str_lindtl As String = ""
        str_hdrinf = "HDRINF"
        str_lindtl = "LINDTL"
        ' Dates here are yyMMdd in en-US, e.g. six digits with a two-digit year.
        docDate = docData.DocumentDate.ToString("yyMMdd", InvC)
        dueDate = docData.DueDate.ToString("yyMMdd", InvC)

        approvebydate = docData.ApproveDate.ToString("yyMMdd", InvC)

        Dim msg As String = ""

        If (ClsWebInventory.Company.CompanyInfo(objDB, objCnn, docData.DocumentShopID, 2, companyData, msg)) Then
            deliveryname = companyData.DeliveryName
            deliveryname = companyData.DeliveryAddress1 & " " & companyData.DeliveryAddress2
            deliverycity = companyData.DeliveryCity
            deliveryprovice = companyData.DeliveryProvince
            deliveryzipcode = companyData.DeliveryZipCode
            deliveryphone += companyData.DeliveryTelephone
            deliveryfax += companyData.DeliveryFax
        End If

        Dim staffData As New ClsWebInventory.Staff_Data
        If (ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, docData.ApproveDocStaffID, staffData, msg)) Then
            approvebystaff = staffData.StaffFirstName & "  " & staffData.StaffLastName
        End If
        sb.Append(vbTab & "<shop_code>" & shop_code & "</shop_code>" & vbNewLine)
        sb.Append(vbTab & "<document_number>" & docData.DocumentNumber & "</document_number>" & vbNewLine)
        sb.Append(vbTab & "<document_date>" & docDate & "</document_date>" & vbNewLine)

        sb.Append(vbTab & "<delivery_address>" & deliveryname & "</delivery_address>" & vbNewLine)
        sb.Append(vbTab & "<delivery_city>" & deliverycity & "</delivery_city>" & vbNewLine)
        sb.Append(vbTab & "<delivery_province>" & deliveryprovice & "</delivery_province>" & vbNewLine)
        sb.Append(vbTab & "<delivery_zipcode>" & deliveryzipcode & "</delivery_zipcode>" & vbNewLine)
        sb.Append(vbTab & "<delivery_phone>" & deliveryphone & "</delivery_phone>" & vbNewLine)
        sb.Append(vbTab & "<delivery_fax>" & deliveryfax & "</delivery_fax>" & vbNewLine)

        sb.Append(vbTab & "<delivery_date>" & dueDate & "</delivery_date>" & vbNewLine)
        sb.Append(vbTab & "<delivery_time>" & docData.DueDate.ToString("HH:mm:ss", InvC) & "</delivery_time>" & vbNewLine)

        sb.Append(vbTab & "<subtotal>" & Format(docData.DocSummary.SubTotal, "###0.00") & "</subtotal>" & vbNewLine)
        sb.Append(vbTab & "<discount>" & Format(docData.DocSummary.Discount, "###0.00") & "</discount>" & vbNewLine)
        sb.Append(vbTab & "<netprice>" & Format(docData.DocSummary.NetPrice, "###0.00") & "</netprice>" & vbNewLine)
        sb.Append(vbTab & "<total_vat>" & Format(docData.DocSummary.TotalVAT, "###0.00") & "</total_vat>" & vbNewLine)
        sb.Append(vbTab & "<grandtotal>" & Format(docData.DocSummary.GrandTotal, "###0.00") & "</grandtotal>" & vbNewLine)

        sb.Append(vbTab & "<remark>" & System.Security.SecurityElement.Escape(docData.DocumentNote) & "</remark>" & vbNewLine)
        sb.Append(vbTab & "<approve_by>" & approvebystaff & "</approve_by>" & vbNewLine)
        sb.Append(vbTab & "<approve_date>" & approvebydate & "</approve_date>" & vbNewLine)
        sb.Append("</po_header>" & vbNewLine)

        sb.Append("<po_items>" & vbNewLine)

        For i As Integer = 0 To docData.DocDetailList.Count - 1

            sb.Append(vbTab & "<po_item item_number=""" & i + 1 & """>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_code>" & docData.DocDetailList(i).SupplierMaterialCode & "</product_code>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_name>" & System.Security.SecurityElement.Escape(docData.DocDetailList(i).MaterialName) & "</product_name>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_qty>" & Format(docData.DocDetailList(i).Amount, "###0.00") & "</product_qty>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_priceperunit>" & docData.DocDetailList(i).PricePerUnit & "</product_priceperunit>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_unit>" & docData.DocDetailList(i).UnitName & "</product_unit>" & vbNewLine)
            sb.Append(vbTab & vbTab & "<product_discount>" & Format(docData.DocDetailList(i).MaterialDiscount, "###0.00") & "</product_discount>" & vbNewLine)

            Dim vat_type As String = ""
            Select Case docData.DocDetailList(i).MaterialVATType
                Case 0
                    vat_type = "N"
                Case 1
                    vat_type = "E"
                Case 2
                    vat_type = "V"
            End Select

            sb.Append(vbTab & vbTab & "<product_vattype>" & vat_type & "</product_vattype>" & vbNewLine)
            If docData.DocDetailList(i).MaterialVATType = 2 Then
                sb.Append(vbTab & "<product_netprice>" & Format((docData.DocDetailList(i).MaterialNetPrice + docData.DocDetailList(i).MaterialVAT), "###0.00") & "</product_netprice>" & vbNewLine)
            Else
                sb.Append(vbTab & vbTab & "<product_netprice>" & Format(docData.DocDetailList(i).MaterialNetPrice, "###0.00") & "</product_netprice>" & vbNewLine)
            End If
            sb.Append(vbTab & "</po_item>" & vbNewLine)
        Next

        sb.Append("</po_items>" & vbNewLine)
        sb.Append("</order>")

        Return sb.ToString
    End Function
    ''' <summary>
    ''' Builds the fixed-width export for vendors 59 and 100276: one HDRINF header line, then one
    ''' LINDTL line per detail item. Each field is cut with Left and padded to its width, so every
    ''' field starts at a fixed column.
    ''' </summary>
    Function genTextFormatForSysaria(ByVal docData As POSInventoryPOROModule.Document_Data, ByVal shop_code As String, ByVal shop_name As String, ByVal dtVendor As DataTable) As String
        Dim sb As New System.Text.StringBuilder
        ' th-TH uses the Thai Buddhist calendar by default, so yyMMdd below carries the last two
        ' digits of the Buddhist-era year, the Gregorian year plus 543.
        InvC = New System.Globalization.CultureInfo("th-TH")
        Dim str_hdrinf As String = ""
        Dim str_lindtl As String = ""
        Dim str_branchid As String = "0100000000000"
        Dim str_fomatDate As String = ""
        Dim str_strdata As String = ""
        Dim str_Suppliercode As String = ""
        Dim DocumentNumber As String = ""
        Dim str_vendername As String = ""
        Dim str_name As String = ""
        Dim str_lastname As String = ""
        Dim str_Name1 As String = ""
        Dim str_name2 As String = ""
        Dim str_name3 As String = ""
        Dim str_strToShopcode As String = ""
        Dim str_shopname As String = ""
        Dim str_whsheasder As String = ""
        Dim str_page As String = ""
        Dim str_Netprice As String = ""
        Dim str_discount As String = ""
        Dim str_Netprice_all As String = ""
        Dim str_connot As String = ""
        Dim str_class As String = ""
        Dim str_linenum As String = ""
        Dim str_textnewonprice As String = ""
        Dim dt_shop As DataTable
        Dim str_shopcodeEx As String = ""
        str_hdrinf = "HDRINF"
        str_lindtl = "LINDTL"
        DocumentNumber = docData.DocumentNumber
        Dim strAry As String() = DocumentNumber.Split("/")
        ' With a four-character shop code, the page part is the last four characters of the text
        ' after the first "/", padded with NUL characters when shorter; otherwise the whole part
        ' after "/" is used. DocumentNumber must contain "/" or strAry(1) throws. For example,
        ' shop "AB12" and "X/000123" give page "0123" and str_whsheasder "AB12PO0123".
        If Len(shop_code) = 4 Then
            str_page = Strings.Right(strAry(1), 4).PadRight(4, Char.MinValue)
        Else
            str_page = strAry(1)
        End If

        str_whsheasder = shop_code & "PO" & str_page
        str_vendername = ""
        str_name = ""
        str_lastname = ""

        ' The vendor row passed in supplies three 50-character name lines: VendorName,
        ' vendorAddress1 and vendorAddress2, each empty when NULL.
        If Not IsDBNull(dtVendor.Rows(0).Item("VendorName")) Then
            str_vendername = dtVendor.Rows(0).Item("VendorName")
        Else
            str_vendername = ""
        End If
        If Not IsDBNull(dtVendor.Rows(0).Item("vendorAddress1")) Then
            str_name = dtVendor.Rows(0).Item("vendorAddress1")
        Else
            str_name = ""
        End If
        If Not IsDBNull(dtVendor.Rows(0).Item("vendorAddress2")) Then
            str_lastname = dtVendor.Rows(0).Item("vendorAddress2")
        Else
            str_lastname = ""
        End If
        Dim compcode As String = ""
        str_shopcodeEx = ""
        ' The destination shop code is companycode followed by shop_code. When shopextdata has no
        ' row or companycode is NULL, "0000" is used as the prefix; the result is then fitted to
        ' 13 characters.
        dt_shop = objDB.List("SELECT * FROM shopextdata WHERE shopid=" & docData.DocumentShopID, objCnn)
        If dt_shop.Rows.Count > 0 Then
            If Not IsDBNull(dt_shop.Rows(0).Item("companycode")) Then
                compcode = dt_shop.Rows(0).Item("companycode")
                str_shopcodeEx = compcode & shop_code
            Else
                str_shopcodeEx = "0000" & shop_code
            End If
        Else
            str_shopcodeEx = "0000" & shop_code
        End If
        Dim companyData As New ClsWebInventory.Company_Data
        Dim msg As String = ""
        Dim str_CompName As String = ""
        Dim str_Companyadd As String = ""
        Dim str_texBranchPlace As String = ""
        ' Company name and first address line come from CompanyInfo. The second address line,
        ' city, province and zip code are joined with spaces into one 50-character field.
        If (ClsWebInventory.Company.CompanyInfo(objDB, objCnn, docData.DocumentShopID, 2, companyData, msg)) Then
            str_CompName = companyData.CompanyName
            str_Companyadd = companyData.CompanyAddress1
            str_texBranchPlace = companyData.CompanyAddress2 & " " & companyData.CompanyCity & " " & companyData.CompanyProvinceName & " " & companyData.CompanyZipCode
        Else
            str_CompName = ""
            str_Companyadd = ""
            str_texBranchPlace = ""
        End If
        ' "AB12PO0123" already fills 10 characters and a shorter value is space-padded on the
        ' right. A longer value keeps its full length, since only PadRight is applied here.
        str_Suppliercode = str_whsheasder.PadRight(10, " ")
        ' Dates take six characters as yyMMdd; Left 6 and PadRight 6 leave a six-character value
        ' unchanged.
        str_fomatDate = Strings.Left(docData.DueDate.ToString("yyMMdd", InvC), 6).PadRight(6, " ")
        str_strdata = Strings.Left(docData.DocumentDate.ToString("yyMMdd", InvC), 6).PadRight(6, " ")
        Dim str_vendercod As String = ""
        str_vendercod = Strings.Left("", 17).PadRight(17, " ")
        str_Name1 = Strings.Left(str_vendername, 50).PadRight(50, " ")
        str_name2 = Strings.Left(str_name, 50).PadRight(50, " ")
        str_name3 = Strings.Left(str_lastname, 50).PadRight(50, " ")
        str_strToShopcode = Strings.Left(str_shopcodeEx, 13).PadRight(13, " ")
        str_shopname = Strings.Left(shop_name, 50).PadRight(50, " ")
        Dim str_taxbarnh As String = str_branchid & str_CompName
        ' str_branchid already has 13 characters, so Left 13 of it followed by the company name
        ' keeps only the branch ID text.
        str_CompName = Strings.Left(str_taxbarnh, 13).PadRight(13, " ")
        str_Companyadd = Strings.Left(str_Companyadd, 49).PadRight(49, " ")
        str_texBranchPlace = Strings.Left(str_texBranchPlace, 50).PadRight(50, " ")
        str_Netprice = Strings.Left(Format(docData.DocSummary.SubTotal, "###0.00"), 15).PadRight(15, " ")
        str_discount = Strings.Left(Format(docData.DocSummary.TotalVAT, "###0.00"), 15).PadRight(15, " ")
        str_Netprice_all = Strings.Left(Format(docData.DocSummary.GrandTotal, "###0.00"), 15).PadRight(15, " ")
        str_connot = Strings.Left(docData.DocumentNote, 50).PadRight(50, " ")
        str_class = ""
        str_class = Strings.Left("", 30).PadRight(30, " ")
        Dim strStuffData As String = ""
        strStuffData = "                                                                                                                                                                       "
        Dim intCal_strStuffData As Integer = strStuffData.Length
        str_linenum = Strings.Left("", intCal_strStuffData).PadRight(intCal_strStuffData, " ")
        sb.Append(str_hdrinf)
        sb.Append(str_Suppliercode)
        sb.Append(str_fomatDate)
        sb.Append(str_strdata)
        sb.Append(str_vendercod)
        sb.Append(str_Name1)
        sb.Append(str_name2)
        sb.Append(str_name3)
        sb.Append(str_strToShopcode)
        sb.Append(str_shopname)
        sb.Append(str_CompName)
        sb.Append(str_Companyadd)
        sb.Append(str_texBranchPlace)
        sb.Append(str_class)
        ' Each fixed amount field is "00.00" padded on the left with zeros to its width. Width 21
        ' gives sixteen zeros followed by "00.00", and width 5 leaves "00.00" as it is.
        sb.Append(Strings.Left("00.00", 21).PadLeft(21, "0"))
        sb.Append(Strings.Left("00.00", 5).PadLeft(5, "0"))
        sb.Append(Strings.Left("00.00", 10).PadLeft(10, "0"))
        sb.Append(Strings.Left("00.00", 5).PadLeft(5, "0"))
        sb.Append(Strings.Left("00.00", 10).PadLeft(10, "0"))
        sb.Append(Strings.Left("00.00", 5).PadLeft(5, "0"))
        sb.Append(Strings.Left("00.00", 10).PadLeft(10, "0"))
        sb.Append(Strings.Left("00.00", 12).PadLeft(12, "0"))
        sb.Append(Strings.Left("00.00", 12).PadLeft(12, "0"))
        sb.Append(Strings.Left("00.00", 12).PadLeft(12, "0"))
        sb.Append(Strings.Left("00.00", 10).PadLeft(10, "0"))
        sb.Append(vbNewLine)
        ' Detail lines are numbered from 1 in DocDetailList order.
        For i As Integer = 0 To docData.DocDetailList.Count - 1
            sb.Append(str_lindtl)
            ' i + 1 is converted to text and left-padded with zeros to three characters, so the
            ' first item is "001" and the twelfth "012". From 1000 on, Left keeps only the first
            ' three digits.
            sb.Append(Strings.Left(i + 1, 3).PadLeft(3, "0"))
            sb.Append(Strings.Left("", 14).PadLeft(14, "0"))
            sb.Append(Strings.Left(" ", 1).PadRight(1, " "))
            Dim str_mname As String = ""
            ' The material name is prefixed with "EN" and fitted to 51 characters.
            str_mname = "EN" & docData.DocDetailList(i).MaterialName
            sb.Append(Strings.Left(str_mname, 51).PadRight(51, " "))
            sb.Append(Strings.Left(docData.DocDetailList(i).SupplierMaterialCode, 31).PadRight(31, " "))
            sb.Append(Strings.Left("000.00 g.", 12).PadRight(12, " "))
            Dim tmp_str_amount As String = ""
            tmp_str_amount = Format(docData.DocDetailList(i).Amount, "###0")
            ' The amount without decimals is joined to the unit name and left-padded with zeros to
            ' 17. Amount 24 with unit "CS" gives thirteen zeros followed by "24CS".
            sb.Append(Strings.Left(tmp_str_amount & docData.DocDetailList(i).UnitName, 17).PadLeft(17, "0"))
            sb.Append(Strings.Left(" ", 1).PadRight(1, " "))
            ' The unit name is zero-padded on the left to 9 characters, so "CS" becomes
            ' "0000000CS".
            sb.Append(Strings.Left(docData.DocDetailList(i).UnitName, 9).PadLeft(9, "0"))
            sb.Append(Strings.Left(" ", 1).PadRight(1, " "))
            ' Price per unit with two decimals, zero-padded on the left to 12: 45.5 gives
            ' "000000045.50".
            sb.Append(Strings.Left(Format(docData.DocDetailList(i).PricePerUnit, "###0.00"), 12).PadLeft(12, "0"))
            sb.Append(Strings.Left("00.00", 5).PadLeft(5, "0"))
            sb.Append(Strings.Left("00.00", 10).PadLeft(10, "0"))
            sb.Append(Strings.Left("00.00", 5).PadLeft(5, "0"))
            sb.Append(Strings.Left("00.00", 10).PadLeft(10, "0"))
            sb.Append(Strings.Left("00.00", 5).PadLeft(5, "0"))
            sb.Append(Strings.Left("00.00", 10).PadLeft(10, "0"))
            sb.Append(Strings.Left("00.00", 5).PadLeft(5, "0"))
            sb.Append(Strings.Left("00.00", 10).PadLeft(10, "0"))
            sb.Append(Strings.Left(Format(docData.DocDetailList(i).PricePerUnit, "###0.00"), 12).PadLeft(12, "0"))
            sb.Append(Strings.Left(Format(docData.DocDetailList(i).MaterialNetPrice, "###0.00"), 12).PadLeft(12, "0"))
            ' Every detail line ends with the same fixed "07.00" field followed by a newline.
            sb.Append(Strings.Left("07.00", 5).PadLeft(5, "0"))
            sb.Append(vbNewLine)
        Next

        str_textnewonprice = sb.ToString
        Return str_textnewonprice
    End Function
    ''' <summary>
    ''' Builds the layout used for all vendors other than 161, 59 and 100276: one H header line,
    ''' then one D line per item, with en-US dates as ddMMyyyy.
    ''' </summary>
    Function genTextFormatForSysariaOther(ByVal docData As POSInventoryPOROModule.Document_Data, ByVal shop_code As String, ByVal shop_name As String) As String
        Dim sb As New System.Text.StringBuilder
        InvC = New System.Globalization.CultureInfo("en-US")
        Dim str_H As String = ""
        Dim str_b As String = ""
        Dim vc_supplier As String = ""
        Dim vc_vendorcode As String = ""
        Dim str_numdoc As String = ""
        Dim str_datedoc As String = ""
        Dim str_duedate As String = ""
        Dim str_netpricetam As String = ""
        Dim str_vatcode As String = ""
        Dim str_netprice As String = ""
        Dim str_connot As String = ""
        Dim str_textnewonprice As String = ""
        str_H = "H"
        str_b = "D"
        vc_supplier = ""
        vc_vendorcode = ""
        str_numdoc = ""
        str_datedoc = ""
        str_duedate = ""
        str_netpricetam = ""
        str_vatcode = ""
        str_netprice = ""
        str_connot = ""
        ' Both the supplier and vendor fields are filled from shop_code. Strings.Right keeps the
        ' last 15 characters, so a long value loses its beginning, and a short one is space-padded
        ' to 15.
        vc_supplier = Strings.Right(shop_code, 15).PadRight(15, " ")
        vc_vendorcode = Strings.Right(shop_code, 15).PadRight(15, " ")
        str_numdoc = Strings.Right(docData.DocumentNumber, 15).PadRight(15, " ")
        str_datedoc = Strings.Right(docData.DocumentDate.ToString("ddMMyyyy", InvC), 8).PadRight(8, " ")
        str_duedate = Strings.Right(docData.DueDate.ToString("ddMMyyyy", InvC), 8).PadRight(8, " ")
        str_netpricetam = Strings.Right(Format(docData.DocSummary.SubTotal, "###0.00"), 15).PadRight(15, " ")
        str_vatcode = Strings.Right(Format(docData.DocSummary.TotalVAT, "###0.00"), 15).PadRight(15, " ")
        ' The grand total and the note are the last two header fields and are not padded, so the
        ' header line length depends on them; the note is cut to 50 characters.
        str_netprice = Strings.Right(Format(docData.DocSummary.GrandTotal, "###0.00"), 15)
        str_connot = Strings.Left(docData.DocumentNote, 50)
        ' The header is "H" followed by the fields in this order, ended by vbNewLine.
        sb.Append(str_H & vc_supplier & vc_vendorcode & str_numdoc & str_datedoc & str_duedate & str_netpricetam & str_vatcode & str_netprice & str_connot & vbNewLine)
        For i As Integer = 0 To docData.DocDetailList.Count - 1
            sb.Append(str_b)
            ' Same three-digit line numbering as the fixed-width layout, starting at "001".
            sb.Append(Strings.Left(i + 1, 3).PadLeft(3, "0"))
            ' Item fields keep their rightmost characters, so a 40-character material name is
            ' reduced to its last 35. Amounts and prices use two decimals.
            sb.Append(Strings.Right(docData.DocDetailList(i).SupplierMaterialCode, 20).PadRight(20, " "))
            sb.Append(Strings.Right(docData.DocDetailList(i).MaterialName, 35).PadRight(35, " "))
            sb.Append(Strings.Right(Format(docData.DocDetailList(i).Amount, "###0.00"), 12).PadRight(12, " "))
            sb.Append(Strings.Right(Format(docData.DocDetailList(i).MaterialNetPrice, "###0.00"), 15).PadRight(15, " "))
            sb.Append(Strings.Right(Format(docData.DocDetailList(i).MaterialVAT, "###0.00"), 15).PadRight(15, " "))
            ' The last item field is net price plus VAT, e.g. 100 and 7 give "107.00", left
            ' unpadded before the newline.
            sb.Append(Strings.Left(Format(docData.DocDetailList(i).MaterialVAT + docData.DocDetailList(i).MaterialNetPrice, "###0.00"), 15) & vbNewLine)
        Next
        str_textnewonprice = sb.ToString
        Return str_textnewonprice
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Permission item IDs compared with staffpermission.permissionitemid. Approve is used by every
    ''' approve web method, and Cancel by CancelDocumentByStaff.
    ''' </summary>
    Public Enum PermissionID
        Approve = 19
        Cancel = 20
    End Enum

End Class
