Namespace API
''' <summary>
''' Request to create (editmode 1) or edit (editmode 2) invoices; both post to InvoiceAPI/Save.
''' </summary>
Public Class InputTaoHoaDonDienTu
    Public Property editmode As Integer '-- 1 tạo mới, 2 sửa
    Public Property data As List(Of InputTaoHoaDonDienTu_data)
End Class
Public Class InputTaoHoaDonDienTu_data
    Inherits InputTaoHoaDonThayThe_data
    Public Property inv_InvoiceAuth_id As String '-- Id hóa đơn cần sửa
End Class
Public Class InputTaoHoaDonThayThe
    Public Property data As List(Of InputTaoHoaDonThayThe_data)
End Class
''' <summary>
''' Request for a replacement invoice, with buyer, seller bank and student fields plus item lines.
''' </summary>
Public Class InputTaoHoaDonThayThe_data
    Public Property inv_originalId As String 'số hóa đơn gốc
    ''' <summary>
    ''' Not nullable, so an unset date stays at 1/1/0001 rather than Nothing.
    ''' </summary>
    Public Property ngayvb As Date '-- Ngày văn bản
    Public Property sovb As String '-- Số văn bản
    Public Property inv_invoiceSeries As String '-- Ký hiệu biểu mẫu
    Public Property inv_invoiceIssuedDate As Date '-- Ngày lập hóa đơn
    Public Property inv_currencyCode As String '-- Mã nguyên tệ
    ''' <summary>
    ''' Single keeps about seven significant digits, so whole numbers above 16,777,216 are not all
    ''' exact.
    ''' </summary>
    Public Property inv_exchangeRate As Single '-- Tỷ giá
    Public Property inv_buyerDisplayName As String '-- Tên người mua
    Public Property masv As String '-- Mã SV
    Public Property khoa As String '-- Khoa
    Public Property lop As String '-- Lớp
    Public Property ma_dt As String '-- Mã đối tượng
    Public Property inv_buyerLegalName As String '-- Tên pháp luật người mua
    Public Property inv_buyerTaxCode As String '-- Mã số thuế người mua
    Public Property inv_buyerAddressLine As String '-- Địa chỉ người mua
    Public Property inv_buyerEmail As String '-- Email người mua
    Public Property inv_buyerBankAccount As String '-- Số tài khoản người mua
    Public Property inv_buyerBankName As String '-- Ngân hàng người mua
    Public Property inv_paymentMethodName As String '-- Phương thức TT
    Public Property inv_sellerBankAccount As String '-- Số tài khoản người bán
    Public Property inv_sellerBankName As String '-- Ngân hàng người bán
    Public Property mau_hd As String '-- Mẫu hóa đơn
    ''' <summary>
    ''' Stays Nothing unless set. Each entry groups item lines under one tab_id.
    ''' </summary>
    Public Property details As List(Of InputTaoHoaDonThayThe_data_details) '-- Chứng từ chi tiết
End Class
Public Class InputTaoHoaDonThayThe_data_details
    Public Property tab_id As String
    Public Property data As List(Of InputTaoHoaDonThayThe_data_details_data)
End Class
Public Class InputTaoHoaDonThayThe_data_details_data
    Public Property stt_rec0 As String '-- Mã phần
    Public Property inv_itemCode As String '-- Mã vật tư
    Public Property inv_itemName As String '-- Tên vật tư
    Public Property inv_unitCode As String '-- Mã ĐVT
    Public Property inv_unitName As String '-- Tên ĐVT
    ''' <summary>
    ''' Money and quantity fields are Decimal, so large amounts stay exact.
    ''' </summary>
    Public Property inv_unitPrice As Decimal '-- Đơn giá nguyên tệ
    Public Property inv_quantity As Decimal '-- Số lượng
    Public Property inv_TotalAmountWithoutVat As Decimal '-- Thành tiền nguyên tệ
    Public Property inv_vatAmount As Decimal '-- Thuế GTGT
    Public Property inv_TotalAmount As Decimal '-- Nguyên tệ sau thuế
    ''' <summary>
    ''' Defaults to False when not supplied.
    ''' </summary>
    Public Property inv_promotion As Boolean '-- Hàng khuyến mại
    Public Property inv_discountPercentage As Single '-- % CK
    Public Property inv_discountAmount As Decimal '-- Tiền CK
    Public Property ma_thue As String '-- Thuế suất
End Class

End Namespace
