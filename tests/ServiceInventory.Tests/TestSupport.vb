Imports System.Net
Imports System.Web.Script.Serialization
Imports CLRUtility
Imports MySql.Data.MySqlClient
Imports POSInventoryPOROModule
Imports POSMySQL.POSControl

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Rows made for the tests, calls of the running service and the stock a transfer would find. Each
''' test uses shops, inventories and materials of its own.
''' </summary>
Public Module TestSupport

    Public ReadOnly Db As New CDBUtil
    Public Const StaffCode As String = "approver"
    Public Const StaffPassword As String = "secret"
    Public Const SmallUnit As Integer = 1
    Public Const LargeUnit As Integer = 10
    Public Const SmallUnitsInLargeUnit As Integer = 12
    Private ReadOnly Json As New JavaScriptSerializer

    ''' <summary>
    ''' A staff whose role may approve and cancel, and a box of twelve pieces.
    ''' </summary>
    Public Sub Seed()
        Sql("INSERT IGNORE INTO staffs VALUES (1, @p0, @p1, 1, 'Somchai', 'Jaidee')", StaffCode,
            System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(StaffPassword, "SHA1"))
        Sql("INSERT IGNORE INTO staffpermission VALUES (1, 19), (1, 20)")
        Sql("INSERT IGNORE INTO unitsmall VALUES (@p0, 'piece')", SmallUnit)
        Sql("INSERT IGNORE INTO unitlarge VALUES (@p0, 'box')", LargeUnit)
        Sql("INSERT IGNORE INTO unitratio VALUES (@p0, @p1, 1, @p2)", LargeUnit, SmallUnit, SmallUnitsInLargeUnit)
    End Sub

    ''' <summary>
    ''' Runs query with values bound to @p0, @p1, ... and returns the rows it selects.
    ''' </summary>
    Public Function Sql(ByVal query As String, ByVal ParamArray values() As Object) As DataTable
        Using cnn As MySqlConnection = Db.EstablishConnection()
            Return Db.List(query, cnn, Nothing, values.Select(Function(v, i) New MySqlParameter("@p" & i, v)).ToArray())
        End Using
    End Function

    Public Sub NewMaterial(ByVal materialId As Integer, ByVal code As String)
        Sql("INSERT INTO materials VALUES (@p0, @p1, @p2, @p3, @p4)", materialId, code, "วัตถุดิบ " & code, "SUP-" & code, SmallUnit)
        Sql("INSERT INTO materialdocumenttypeunitsetting VALUES (@p0, 39, @p1, @p2, 1)", materialId, LargeUnit, SmallUnit)
    End Sub

    ''' <summary>
    ''' Makes a document through ImportDocument with one line of pieces at 10 a piece for each
    ''' (materialId, amount) pair.
    ''' </summary>
    Public Function NewDocument(ByVal shopId As Integer, ByVal docType As Integer, ByVal status As Integer, ByVal vendorId As Integer,
                                ByVal toInvId As Integer, ByVal fromInvId As Integer, ByVal docDate As Date,
                                ByVal ParamArray materialAndAmount() As Integer) As Integer
        Using cnn As MySqlConnection = Db.EstablishConnection()
            Dim docId As Integer
            ImportDocument.CreateAndApproveNewDocument(Db, cnn, Nothing, docId, shopId, vendorId, 0, 0, shopId, toInvId, fromInvId, docType,
                                                       status, docDate, 0, 0, 0, 0, "", "", Utilitys.FormatDateTime(Now), 1, "NULL", 0, 0)
            Dim lines As New List(Of String)
            For i As Integer = 0 To materialAndAmount.Length - 1 Step 2
                Dim amount As Integer = materialAndAmount(i + 1)
                lines.Add(ImportDocument.StringForAddNewDocumentDetail(docId, shopId, i \ 2 + 1, materialAndAmount(i), amount, 0, 0, 10, 0, 10,
                                                                       amount * 0.7D, 1, SmallUnit, SmallUnit, "piece", 1, amount * 10, 0, 0, 0, 0, 0))
            Next
            ImportDocument.InsertGroupOfDocumentDetail(Db, cnn, Nothing, String.Join(",", lines), False)
            Return docId
        End Using
    End Function

    Public Function LoadDocument(ByVal poModule As POSInventoryPOROModule.POSInventoryPOROModule, ByVal docId As Integer, ByVal shopId As Integer) As Document_Data
        Dim doc As Document_Data = Nothing
        Assert.True(poModule.LoadDocumentDetail(docId, shopId, False, 0, 0, doc, ""))
        Return doc
    End Function

    ''' <summary>
    ''' The stock of a material in an inventory, in pieces, as a transfer out of it finds it.
    ''' </summary>
    Public Function Stock(ByVal materialId As Integer, ByVal inventoryId As Integer) As Decimal
        Const StockShop As Integer = 90
        Dim transferId As Integer = NewDocument(StockShop, POSInventoryPOROModule.POSInventoryPOROModule.DocumentTypeTransfer, 1, 0, 0,
                                                inventoryId, Today, materialId, 1)
        Using cnn As MySqlConnection = Db.EstablishConnection()
            Dim poModule As New POSInventoryPOROModule.POSInventoryPOROModule(Db, cnn, 1, inventoryId, 2)
            Dim found As List(Of MaterialTransferAndCurrentAmount_Data) = Nothing
            poModule.CheckMaterialInStockEnoughForTransferDocument(LoadDocument(poModule, transferId, StockShop), found)
            Return found(0).CurrentAmount
        End Using
    End Function

    ''' <summary>
    ''' Posts args as JSON to a web method of the running service and returns its "d".
    ''' </summary>
    Public Function CallService(ByVal method As String, ByVal args As Object) As String
        Dim url As String = If(Environment.GetEnvironmentVariable("SERVICE_URL"), "http://127.0.0.1:8080") & "/ServiceInventory.asmx/" & method
        Using client As New WebClient
            client.Encoding = Text.Encoding.UTF8
            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            Return Json.Deserialize(Of Dictionary(Of String, Object))(client.UploadString(url, Json.Serialize(args)))("d")
        End Using
    End Function

    ''' <summary>
    ''' Calls one of the staff's document methods on a document, with extra arguments where it takes them.
    ''' </summary>
    Public Function CallAsStaff(ByVal method As String, ByVal docId As Integer, ByVal shopId As Integer,
                                Optional ByVal extra As Dictionary(Of String, Object) = Nothing) As ResultsData
        Dim args As New Dictionary(Of String, Object) From {
            {"txtUser", StaffCode}, {"txtPass", StaffPassword}, {"StaffID", 1}, {"InvenID", shopId}, {"LangID", 2},
            {"DocumentID", docId}, {"DocumentShopID", shopId}}
        If extra IsNot Nothing Then
            For Each pair In extra
                args(pair.Key) = pair.Value
            Next
        End If
        Return CallForResult(method, args)
    End Function

    Public Function CallForResult(ByVal method As String, ByVal args As Object) As ResultsData
        Return Json.Deserialize(Of ResultsData)(CallService(method, args))
    End Function

End Module
