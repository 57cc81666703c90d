Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace ClsWebInventory

    ''' <summary>
    ''' Holds one companyinfo row as strings. CompanyInfo sets each property from the column of the
    ''' same name with ToString, so a NULL column arrives as an empty string rather than Nothing.
    ''' </summary>
    Public Class Company_Data
        Public Property CompanyName As String
        Public Property CompanyAddress1 As String
        Public Property CompanyAddress2 As String
        Public Property CompanyCity As String
        Public Property CompanyProvinceName As String
        Public Property CompanyZipCode As String
        Public Property DeliveryName As String
        Public Property DeliveryAddress1 As String
        Public Property DeliveryAddress2 As String
        Public Property DeliveryCity As String
        Public Property DeliveryProvince As String
        Public Property DeliveryZipCode As String
        Public Property DeliveryTelephone As String
        Public Property DeliveryFax As String
    End Class

    ''' <summary>
    ''' Filled by Staffs.StaffInfo from the staffs row of one StaffID.
    ''' </summary>
    Public Class Staff_Data
        Public Property StaffFirstName As String
        Public Property StaffLastName As String
    End Class

    ''' <summary>
    ''' Reads companyinfo through the caller's CDBUtil and open connection, with no transaction. The
    ''' langId parameter of CompanyInfo is not read.
    ''' </summary>
    Public Class Company

        ''' <summary>
        ''' Reads the company and delivery data of a shop from companyinfo. False with msg when the
        ''' shop has none.
        ''' </summary>
        Public Shared Function CompanyInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopId As Integer, _
                                           ByVal langId As Integer, ByRef companyData As Company_Data, ByRef msg As String) As Boolean
            ' Only the first row is used. The query has no ORDER BY, so if a ShopID has several
            ' companyinfo rows, which one is read is not fixed.
            Dim tbl As DataTable = objDB.List("SELECT * FROM companyinfo WHERE ShopID = @ShopID", objCnn, Nothing, _
                                              New MySqlParameter("@ShopID", shopId))
            ' On an empty result companyData is left as it came in, and only msg is set.
            If tbl.Rows.Count = 0 Then
                msg = "ไม่พบข้อมูลบริษัทของร้านนี้"
                Return False
            End If
            ' companyData is filled property by property and never created here, so the caller
            ' must pass an existing Company_Data; Nothing would fail at the first assignment.
            Dim row As DataRow = tbl.Rows(0)
            companyData.CompanyName = row("CompanyName").ToString
            companyData.CompanyAddress1 = row("CompanyAddress1").ToString
            companyData.CompanyAddress2 = row("CompanyAddress2").ToString
            companyData.CompanyCity = row("CompanyCity").ToString
            companyData.CompanyProvinceName = row("CompanyProvinceName").ToString
            companyData.CompanyZipCode = row("CompanyZipCode").ToString
            companyData.DeliveryName = row("DeliveryName").ToString
            companyData.DeliveryAddress1 = row("DeliveryAddress1").ToString
            companyData.DeliveryAddress2 = row("DeliveryAddress2").ToString
            companyData.DeliveryCity = row("DeliveryCity").ToString
            companyData.DeliveryProvince = row("DeliveryProvince").ToString
            companyData.DeliveryZipCode = row("DeliveryZipCode").ToString
            companyData.DeliveryTelephone = row("DeliveryTelephone").ToString
            companyData.DeliveryFax = row("DeliveryFax").ToString
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Reads staff names through the caller's CDBUtil and connection, outside any transaction.
    ''' </summary>
    Public Class Staffs

        ''' <summary>
        ''' Reads a staff's first and last name. False with msg when there is no such staff.
        ''' </summary>
        Public Shared Function StaffInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffId As Integer, _
                                         ByRef staffData As Staff_Data, ByRef msg As String) As Boolean
            ' The ID is bound as a parameter rather than joined into the SQL text. Only the two
            ' name columns are fetched.
            Dim tbl As DataTable = objDB.List("SELECT StaffFirstName, StaffLastName FROM staffs WHERE StaffID = @StaffID", objCnn, Nothing, _
                                              New MySqlParameter("@StaffID", staffId))
            If tbl.Rows.Count = 0 Then
                msg = "ไม่พบข้อมูลพนักงาน"
                Return False
            End If
            ' As in CompanyInfo, staffData must already exist, and a NULL name becomes an empty
            ' string through ToString.
            staffData.StaffFirstName = tbl.Rows(0).Item("StaffFirstName").ToString
            staffData.StaffLastName = tbl.Rows(0).Item("StaffLastName").ToString
            Return True
        End Function

    End Class

End Namespace
