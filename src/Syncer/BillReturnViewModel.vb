Namespace Syncer
''' <summary>
''' One credit note as SendBillViewReturnModel posts it to /api/billreturn; the property names are
''' the JSON fields.
''' </summary>
Public Class BillReturnViewModel
    ''' <summary>
    ''' Sent as plain text in the JSON body. The request log masks the password, as the logging test
    ''' checks.
    ''' </summary>
    Public Property username As String
    Public Property password As String
    Public Property seller_pan As String
    Public Property buyer_pan As String
    Public Property buyer_name As String
    ''' <summary>
    ''' The tests expect today's fiscal year in the "F/Y 2023-24" form here, not the dotted Nepali
    ''' form that a bill carries.
    ''' </summary>
    Public Property fiscal_year As String
    ''' <summary>
    ''' For a voided receipt this is the receipt number again; for a stay it is bill_no.
    ''' </summary>
    Public Property ref_invoice_number As String
    ''' <summary>
    ''' For a voided receipt this is the receipt number; for a stay it is cancelation_no.
    ''' </summary>
    Public Property credit_note_number As String
    Public Property credit_note_date As String
    Public Property reason_for_return As String
    Public Property total_sales As Double
    Public Property taxable_sales_vat As Double
    Public Property vat As Double
    Public Property excisable_amount As Double
    Public Property excise As Double
    Public Property taxable_sales_hst As Double
    Public Property hst As Double
    Public Property amount_for_esf As Double
    Public Property esf As Double
    Public Property export_sales As Double
    Public Property tax_exempted_sales As Double
    ''' <summary>
    ''' Takes the second argument of SendBillViewReturnModel.
    ''' </summary>
    Public Property isrealtime As Boolean
    Public Property datetimeClient As String
End Class
End Namespace
