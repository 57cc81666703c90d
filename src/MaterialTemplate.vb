' Carries purchase-order, invoice, vendor and material values as plain settable properties with no
' logic; unset strings stay Nothing and numbers stay zero.
Imports Microsoft.VisualBasic

Public Class MaterialTemplate

    Public Property po_code As String
    ''' <summary>
    ''' Dates are plain strings, so no date format is checked.
    ''' </summary>
    Public Property po_date As String
    Public Property invoice_code As String
    Public Property invoice_date As String
    Public Property vendor_code As String
    Public Property vendor_name As String
    Public Property material_code As String
    Public Property material_code_ext As String
    Public Property material_qty As Decimal
    Public Property material_netprice As Decimal
    Public Property material_vattype As Integer
    Public Property material_priceperunit As Decimal
    Public Property material_vat As Decimal

End Class
