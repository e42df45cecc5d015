' Uses the library as a caller does, against the server whose URL is its argument
' (by default the stand-in of stubs/).
Module Program
    Sub Main(args As String())
        gApiLink = If(args.Length > 0, args(0).TrimEnd("/"c), "http://127.0.0.1:5080")
        ' Both services are reached at one base address here, so the Viettel link is copied from
        ' the M-Invoice one.
        APILinkViettel = gApiLink

        ' Each inv_TotalAmount is set by hand to quantity times unit price (2 × 50000 = 100000),
        ' so the invoice totals 1100000; nothing here recomputes it.
        Dim lines As New List(Of InputTaoHoaDonThayThe_data_details_data) From {
            New InputTaoHoaDonThayThe_data_details_data With {.stt_rec0 = "1", .inv_itemName = "Học phí", .inv_quantity = 1, .inv_unitPrice = 1000000, .inv_TotalAmount = 1000000},
            New InputTaoHoaDonThayThe_data_details_data With {.stt_rec0 = "2", .inv_itemName = "Tiền sách", .inv_quantity = 2, .inv_unitPrice = 50000, .inv_TotalAmount = 100000}}
        Dim invoice As New InputTaoHoaDonDienTu_data With {.inv_invoiceSeries = "1C26TAA", .inv_invoiceIssuedDate = Date.Today, .inv_currencyCode = "VND",
            .inv_exchangeRate = 1, .inv_buyerDisplayName = "Nguyễn Văn A", .inv_paymentMethodName = "TM/CK",
            .details = New List(Of InputTaoHoaDonThayThe_data_details) From {New InputTaoHoaDonThayThe_data_details With {.tab_id = "TAB00188", .data = lines}}}
        ' editmode 1 is the value sent when creating; the edit in the tests sends 2 through
        ' SuaHoaDon instead.
        Dim saved = TaoHoaDon(New InputTaoHoaDonDienTu With {.editmode = 1, .data = New List(Of InputTaoHoaDonDienTu_data) From {invoice}})
        If saved.ok Then
            ' On success, data carries the number and the inv_InvoiceAuth_id, the id that the
            ' later edit, replacement, cancel and print calls take.
            Console.WriteLine("M-Invoice invoice No. " & saved.data.inv_invoiceNumber & ", inv_InvoiceAuth_id " & saved.data.inv_InvoiceAuth_id)
        Else
            Console.WriteLine("M-Invoice refused: " & saved.error)
        End If

        ' In this model amounts are strings and the total in words is written by hand, so both
        ' must be changed along with the item lines; series, template and seller fields come from
        ' the library's settings.
        Dim viettelInvoice As New ObjInvoiceInfo With {
            .generalInvoiceInfo = New generalInvoiceInfo With {.invoiceType = invoiceType, .templateCode = templateCode, .invoiceSeries = invoiceSeries, .currencyCode = "VND"},
            .sellerInfo = New SellerInfo With {.sellerLegalName = sellerLegalName, .sellerTaxCode = CodeTaxViettel, .sellerAddressLine = sellerAddressLine},
            .buyerInfo = New BuyerInfo With {.buyerName = "Nguyễn Văn A", .buyerIdType = "1", .buyerIdNo = "079200000001"},
            .itemInfo = New List(Of ItemInfo) From {
                New ItemInfo With {.lineNumber = 1, .itemName = "Học phí", .unitPrice = "1000000", .quantity = "1", .itemTotalAmountWithoutTax = "1000000"},
                New ItemInfo With {.lineNumber = 2, .itemName = "Tiền sách", .unitPrice = "50000", .quantity = "2", .itemTotalAmountWithoutTax = "100000"}},
            .summarizeInfo = New SummarizeInfo With {.totalAmountWithTax = "1100000", .totalAmountWithTaxInWords = "Một triệu một trăm nghìn đồng"}}
        ' The seller tax code is the last segment of the createInvoice path.
        Dim reply = JsonConvert.DeserializeObject(Of Request)(webRequestViettel(APILinkViettel & "/services/einvoiceapplication/api/InvoiceAPI/InvoiceWS/createInvoice/" & CodeTaxViettel,
                                                                                 JsonConvert.SerializeObject(viettelInvoice), "POST", "application/json"))
        ' A null errorCode marks success; only then is result read.
        If reply.errorCode Is Nothing Then
            Console.WriteLine("Viettel invoice No. " & reply.result.invoiceNo)
        Else
            ' Single quotes are doubled so that an error code containing one cannot break the
            ' DataTable filter; when dtError has no row for the code, the server's own description
            ' is printed instead.
            Dim described = dtError.Select("ERROR_CODE = '" & reply.errorCode.Replace("'", "''") & "'")
            Console.WriteLine("Viettel error " & reply.errorCode & ": " & If(described.Length > 0, described(0)("DESCRIPTION_VI"), reply.description))
        End If
    End Sub
End Module
