Namespace Syncer
''' <summary>
''' One bill as SendBillViewModel posts it to /api/bill; the property names are the JSON fields.
''' </summary>
Public Class BillViewModel
    Public Property username As String
    Public Property password As String
    Public Property seller_pan As String
    Public Property buyer_pan As String
    Public Property buyer_name As String
    ''' <summary>
    ''' The tests expect the dotted Nepali form, such as 2080.081, not the "F/Y" form of credit
    ''' notes.
    ''' </summary>
    Public Property fiscal_year As String
    Public Property invoice_number As String
    ''' <summary>
    ''' The DateMiti text of the bill's day with dots, so a stored 2080-10-06 is sent as 2080.10.06.
    ''' </summary>
    Public Property invoice_date As String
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
    ''' Takes the second argument of SendBillViewModel.
    ''' </summary>
    Public Property isrealtime As Boolean
    Public Property datetimeClient As String
End Class
End Namespace
