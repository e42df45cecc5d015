Public Class ViettelTests

    Private Shared ReadOnly Services As String = "/services/einvoiceapplication/api/InvoiceAPI/"

    Public Sub New()
        StandIn.Start()
    End Sub

    ''' <summary>
    ''' Only the buyer id number varies between invoices, and the line amounts 1000000 + 100000
    ''' match totalAmountWithTax 1100000.
    ''' </summary>
    Private Shared Function NewInvoice(buyerIdNo As String) As ObjInvoiceInfo
        Return New ObjInvoiceInfo With {
            .generalInvoiceInfo = New generalInvoiceInfo With {.invoiceType = invoiceType, .templateCode = templateCode, .invoiceSeries = invoiceSeries,
                .currencyCode = "VND", .invoiceIssuedDate = "1781481600000", .paymentTypeName = "TM/CK"},
            .sellerInfo = New SellerInfo With {.sellerLegalName = sellerLegalName, .sellerTaxCode = CodeTaxViettel, .sellerAddressLine = sellerAddressLine},
            .buyerInfo = New BuyerInfo With {.buyerName = "Nguyễn Văn A", .buyerIdType = "1", .buyerIdNo = buyerIdNo},
            .itemInfo = New List(Of ItemInfo) From {
                New ItemInfo With {.lineNumber = 1, .itemName = "Học phí", .unitPrice = "1000000", .quantity = "1", .itemTotalAmountWithoutTax = "1000000"},
                New ItemInfo With {.lineNumber = 2, .itemName = "Tiền sách", .unitPrice = "50000", .quantity = "2", .itemTotalAmountWithoutTax = "100000"}},
            .summarizeInfo = New SummarizeInfo With {.totalAmountWithoutTax = "1100000", .totalAmountWithTax = "1100000",
                .totalAmountWithTaxInWords = "Một triệu một trăm nghìn đồng"}}
    End Function

    ''' <summary>
    ''' The reply string is read as a Request whatever its errorCode, so refusals come back as data
    ''' rather than exceptions.
    ''' </summary>
    Private Shared Function Issue(invoice As ObjInvoiceInfo) As Request
        Dim reply = webRequestViettel(APILinkViettel & Services & "InvoiceWS/createInvoice/" & CodeTaxViettel, JsonConvert.SerializeObject(invoice), "POST", "application/json")
        Return JsonConvert.DeserializeObject(Of Request)(reply)
    End Function

    ''' <summary>
    ''' buyerIdType "1" must equal NewInvoice's value, since the key carries it together with the
    ''' transaction id.
    ''' </summary>
    Private Shared Function Key(issued As result, buyerIdNo As String) As generalInvoiceInfo
        Return New generalInvoiceInfo With {.transactionUuid = issued.transactionID, .buyerIdType = "1", .buyerIdNo = buyerIdNo}
    End Function

    <Fact>
    Public Sub IssuedInvoicesThroughBothClientsFollowOn()
        ' One invoice goes through each client, and tests never run side by side, so nothing is
        ' issued in between. If the first number is invoiceSeries followed by 7, the second must
        ' be invoiceSeries followed by 8; the absolute value depends on earlier tests.
        Dim first = Issue(NewInvoice("079200000001"))
        Dim reply = RestSharpRequestViettel(APILinkViettel & Services & "InvoiceWS/createInvoice/" & CodeTaxViettel,
                                            JsonConvert.SerializeObject(NewInvoice("079200000002")), "POST", "application/json")
        Dim second = JsonConvert.DeserializeObject(Of Request)(reply)
        Assert.Null(first.errorCode)
        Assert.Null(second.errorCode)
        Assert.StartsWith(invoiceSeries, first.result.invoiceNo)
        Assert.Equal(invoiceSeries & (CInt(first.result.invoiceNo.Substring(invoiceSeries.Length)) + 1), second.result.invoiceNo)
        Assert.Equal(CodeTaxViettel, second.result.supplierTaxCode)
        Assert.NotEmpty(second.result.reservationCode)
        Assert.NotEqual(first.result.transactionID, second.result.transactionID)
    End Sub

    <Fact>
    Public Sub AnInvoiceWithoutTemplateGetsTheDescribedErrorCode()
        Dim invoice = NewInvoice("079200000003")
        ' An empty template code is refused. dtError must map the code to exactly one Vietnamese
        ' description, and an unknown code to no row.
        invoice.generalInvoiceInfo.templateCode = ""
        Dim refused = Issue(invoice)
        Assert.Equal("TEMPLATE_NOT_FOUND", refused.errorCode)
        Assert.Equal("Không tìm thấy mẫu hóa đơn", dtError.Select("ERROR_CODE = '" & refused.errorCode & "'").Single()("DESCRIPTION_VI").ToString())
        Assert.Empty(dtError.Select("ERROR_CODE = 'NOT_A_CODE'"))
    End Sub

    <Fact>
    Public Sub SearchFindsTheIssuedInvoiceOnly()
        Dim issued = Issue(NewInvoice("079200000004")).result
        Dim url = APILinkViettel & Services & "InvoiceWS/searchInvoiceByTransactionUuid"
        ' The issued transaction's key finds exactly that invoice; the same key with a fresh
        ' transaction id gets NO_RECORD_FOUND rather than an empty list.
        Dim found = JsonConvert.DeserializeObject(Of GetThongTinFile)(webRequestViettel(url, JsonConvert.SerializeObject(Key(issued, "079200000004")), "POST", "application/json"))
        Assert.Equal(issued.invoiceNo, found.result.Single().invoiceNo)
        Dim unknown = Key(issued, "079200000004")
        unknown.transactionUuid = Guid.NewGuid().ToString()
        Assert.Equal("NO_RECORD_FOUND", JsonConvert.DeserializeObject(Of GetThongTinFile)(webRequestViettel(url, JsonConvert.SerializeObject(unknown), "POST", "application/json")).errorCode)
    End Sub

    <Fact>
    Public Sub InvoiceFilesHoldWhatWasIssued()
        Dim first = Issue(NewInvoice("079200000005")).result
        Dim second = Issue(NewInvoice("079200000006")).result
        ' The file must contain the buyer id it was issued with. The zip must hold one entry per
        ' key, named by invoice number, in the order the keys were sent, so Entries(1) is the
        ' second invoice.
        Dim pdf = JsonConvert.DeserializeObject(Of PDFFileResponse)(webRequestViettel(APILinkViettel & Services & "InvoiceUtilsWS/getInvoiceRepresentationFile",
                                                                                      JsonConvert.SerializeObject(Key(first, "079200000005")), "POST", "application/json"))
        Assert.Contains("079200000005", Text.Encoding.UTF8.GetString(pdf.fileToBytes))
        Dim zip = JsonConvert.DeserializeObject(Of ZipFileResponse)(webRequestViettel(APILinkViettel & Services & "InvoiceUtilsWS/getFileInvoiceByListId",
            JsonConvert.SerializeObject({Key(first, "079200000005"), Key(second, "079200000006")}), "POST", "application/json"))
        Using archive As New IO.Compression.ZipArchive(New IO.MemoryStream(zip.fileToBytes))
            Assert.Equal({first.invoiceNo & ".txt", second.invoiceNo & ".txt"}, archive.Entries.Select(Function(entry) entry.FullName))
            Using reader As New IO.StreamReader(archive.Entries(1).Open())
                Assert.Contains("Tiền sách", reader.ReadToEnd())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedLoginThrowsAndAMissingRouteGivesTheLibraryError()
        Dim builtIn = PassViettel
        ' While the server refuses the password, Issue must throw a WebException. A password with
        ' quotes and a backslash then checks escaping, and Finally restores both sides for later
        ' tests.
        ViettelStandIn.AcceptedPassword = "another password"
        Try
            Assert.Throws(Of Net.WebException)(Function() Issue(NewInvoice("079200000007")))
            PassViettel = "mật ""khẩu"" \ mới"
            ViettelStandIn.AcceptedPassword = PassViettel
            Assert.Null(Issue(NewInvoice("079200000007")).errorCode)
        Finally
            PassViettel = builtIn
            ViettelStandIn.AcceptedPassword = builtIn
        End Try
        ' A route the server lacks gets a 404 status. The test expects webRequestViettel to return
        ' Request JSON carrying 404 as errorCode and in the description, instead of throwing.
        Dim reply = JsonConvert.DeserializeObject(Of Request)(webRequestViettel(APILinkViettel & Services & "NoSuchRoute", "{}", "POST", "application/json"))
        Assert.Equal("404", reply.errorCode)
        Assert.Contains("404", reply.description)
    End Sub

    <Fact>
    Public Sub Base64RoundTripsVietnameseText()
        Dim text = "Tổng tiền sau thuế bằng chữ"
        ' The fixed literal pins the exact output for a word with Vietnamese diacritics, so
        ' changing Base64Encode's text encoding fails here even though the round trip below would
        ' still pass.
        Assert.Equal("VOG7lW5n", Base64Encode("Tổng"))
        Assert.Equal(text, Base64Decode(Base64Encode(text)))
    End Sub

End Class
