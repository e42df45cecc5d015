' Stand-in for the Viettel e-invoice API, written from mdlCommonViettel and its data classes:
' login, issuing, search and invoice files. Not the real service.
Public Module ViettelStandIn
    ''' <summary>
    ''' The one account it accepts: mdlCommonViettel's by default; a test may set another.
    ''' </summary>
    Public AcceptedUser As String = UserViettel
    Public AcceptedPassword As String = PassViettel

    Private Const Services As String = "/services/einvoiceapplication/api/InvoiceAPI/"
    Private ReadOnly Tokens As New HashSet(Of String)
    Private ReadOnly Issued As New List(Of (Invoice As ObjInvoiceInfo, Result As result))
    Private ReadOnly LastNumbers As New Dictionary(Of String, Integer)

    Public Function Answer(request As HttpListenerRequest, path As String, body As String) As Object
        If path = "/auth/login" Then Return Login(JObject.Parse(body))
        If request.Cookies("access_token") Is Nothing OrElse Not Tokens.Contains(request.Cookies("access_token").Value) Then Return 401
        If path.StartsWith(Services & "InvoiceWS/createInvoice/") Then
            Return Create(path.Substring(path.LastIndexOf("/"c) + 1), JsonConvert.DeserializeObject(Of ObjInvoiceInfo)(body))
        End If
        Select Case path
            Case Services & "InvoiceWS/searchInvoiceByTransactionUuid"
                Return Search(JsonConvert.DeserializeObject(Of generalInvoiceInfo)(body))
            Case Services & "InvoiceUtilsWS/getInvoiceRepresentationFile"
                Return FileOf(JsonConvert.DeserializeObject(Of generalInvoiceInfo)(body))
            Case Services & "InvoiceUtilsWS/getFileInvoiceByListId"
                Return ZipOf(JsonConvert.DeserializeObject(Of List(Of generalInvoiceInfo))(body))
        End Select
        Return 404
    End Function

    ''' <summary>
    ''' A refused account gets HTTP 500, which dtError explains as a wrong user or password.
    ''' </summary>
    Private Function Login(account As JObject) As Object
        If account.Value(Of String)("username") <> AcceptedUser OrElse account.Value(Of String)("password") <> AcceptedPassword Then Return 500
        Dim issued As New responseGetAccessToken With {.access_token = Guid.NewGuid().ToString("N"), .token_type = "bearer", .expires_in = "3600"}
        Tokens.Add(issued.access_token)
        Return issued
    End Function

    Private Function Create(supplierTaxCode As String, invoice As ObjInvoiceInfo) As Request
        If String.IsNullOrEmpty(invoice.generalInvoiceInfo?.templateCode) Then
            Return New Request With {.errorCode = "TEMPLATE_NOT_FOUND", .description = "generalInvoiceInfo.templateCode is empty"}
        End If
        If String.IsNullOrEmpty(invoice.summarizeInfo?.totalAmountWithTaxInWords) Then
            Return New Request With {.errorCode = "TOTAL_AMOUNT_WITH_TAX_IN_WORDS_NULL", .description = "summarizeInfo.totalAmountWithTaxInWords is empty"}
        End If
        Dim series = If(invoice.generalInvoiceInfo.invoiceSeries, "")
        LastNumbers(series) = LastNumbers.GetValueOrDefault(series) + 1
        Dim issuedResult As New result With {.supplierTaxCode = supplierTaxCode, .invoiceNo = series & LastNumbers(series),
            .transactionID = Guid.NewGuid().ToString(), .reservationCode = Guid.NewGuid().ToString("N").Substring(0, 10).ToUpperInvariant()}
        Issued.Add((invoice, issuedResult))
        Return New Request With {.result = issuedResult}
    End Function

    ''' <summary>
    ''' The issued invoices whose transactionID and buyer id are the lookup key's.
    ''' </summary>
    Private Function Matching(key As generalInvoiceInfo) As List(Of (Invoice As ObjInvoiceInfo, Result As result))
        Return Issued.Where(Function(i) i.Result.transactionID = key.transactionUuid AndAlso i.Invoice.buyerInfo?.buyerIdType = key.buyerIdType _
                                AndAlso i.Invoice.buyerInfo?.buyerIdNo = key.buyerIdNo).ToList()
    End Function

    Private Function Search(key As generalInvoiceInfo) As GetThongTinFile
        Dim found = Matching(key)
        If found.Count = 0 Then Return New GetThongTinFile With {.errorCode = "NO_RECORD_FOUND", .transactionUuid = key.transactionUuid}
        Return New GetThongTinFile With {.transactionUuid = key.transactionUuid, .result = found.Select(Function(i) i.Result).ToList()}
    End Function

    ''' <summary>
    ''' A plain-text rendering of the invoice's fields stands in for the PDF renderer.
    ''' </summary>
    Private Function FileOf(key As generalInvoiceInfo) As PDFFileResponse
        Dim found = Matching(key)
        If found.Count = 0 Then Return New PDFFileResponse With {.errorCode = "NO_RECORD_FOUND"}
        Return New PDFFileResponse With {.fileName = found(0).Result.invoiceNo & ".txt", .fileToBytes = Text.Encoding.UTF8.GetBytes(
            "Stand-in rendering, not a PDF, of invoice " & found(0).Result.invoiceNo & vbLf & JsonConvert.SerializeObject(found(0).Invoice, Formatting.Indented))}
    End Function

    ''' <summary>
    ''' One zip holding the file of each invoice in the list.
    ''' </summary>
    Private Function ZipOf(keys As List(Of generalInvoiceInfo)) As ZipFileResponse
        Dim files = keys.Select(AddressOf FileOf).ToList()
        If files.Any(Function(file) file.errorCode IsNot Nothing) Then Return New ZipFileResponse With {.errorCode = "NO_RECORD_FOUND"}
        Using zipped As New MemoryStream
            Using archive As New ZipArchive(zipped, ZipArchiveMode.Create)
                For Each file In files
                    Using entry = archive.CreateEntry(file.fileName).Open()
                        entry.Write(file.fileToBytes, 0, file.fileToBytes.Length)
                    End Using
                Next
            End Using
            Return New ZipFileResponse With {.errorCode = "0", .fileName = "invoices.zip", .fileToBytes = zipped.ToArray()}
        End Using
    End Function
End Module
