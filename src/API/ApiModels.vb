' Defines invoice response shapes that pair a nullable ok flag with an error string; the invoice
' result also carries a window id and data.
Namespace API
Public Class OutXoaHoaDon
    ''' <summary>
    ''' Nullable, so a flag that is never set stays Nothing rather than False.
    ''' </summary>
    Public Property ok As Boolean?
    Public Property [error] As String
End Class
Public Class OutputHoaDonDienTu
	Public Property windowid As String
	Public Property ok As Boolean?
	Public Property [error] As String
	Public Property data As HoaDonDienTu_Result_data
End Class
Public Class HoaDonDienTu_Result_data
    Public Property inv_InvoiceAuth_id As String
    Public Property inv_invoiceNumber As Integer
End Class

End Namespace
