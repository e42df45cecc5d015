Public Class MInvoiceTests

    ''' <summary>
    ''' A stand-in xdg-open, first on PATH, that writes the URL it is handed to a file.
    ''' </summary>
    Private Shared ReadOnly OpenerFolder As String = InstallOpener()

    ''' <summary>
    ''' A new instance is built for every test, but Start returns its saved URL after the first
    ''' call, so the server starts only once.
    ''' </summary>
    Public Sub New()
        StandIn.Start()
    End Sub

    ''' <summary>
    ''' The script writes url.tmp and then renames it to url. PreviewPage waits only for url to
    ''' exist, so it never reads a half-written address. The ':' separator is the Unix PATH form,
    ''' and processes started afterwards inherit the new PATH.
    ''' </summary>
    Private Shared Function InstallOpener() As String
        Dim folder = IO.Directory.CreateTempSubdirectory().FullName
        Dim opener = IO.Path.Combine(folder, "xdg-open")
        IO.File.WriteAllText(opener, "#!/bin/sh" & vbLf & "printf '%s' ""$1"" > """ & folder & "/url.tmp"" && mv """ & folder & "/url.tmp"" """ & folder & "/url""" & vbLf)
        IO.File.SetUnixFileMode(opener, IO.UnixFileMode.UserRead Or IO.UnixFileMode.UserWrite Or IO.UnixFileMode.UserExecute)
        Environment.SetEnvironmentVariable("PATH", folder & ":" & Environment.GetEnvironmentVariable("PATH"))
        Return folder
    End Function

    ''' <summary>
    ''' Opens the invoice with InHoaDon and fetches the page at the URL the browser was handed, as text.
    ''' </summary>
    Private Shared Function PreviewPage(id As String) As String
        Dim opened = IO.Path.Combine(OpenerFolder, "url")
        ' Deleting the previous test's file keeps a stale URL from being read; File.Delete does
        ' not throw when the file is absent.
        IO.File.Delete(opened)
        InHoaDon(id)
        ' Polls every 50 ms for up to 10 seconds; if the file never appears, ReadAllText below
        ' throws and the test fails there.
        Dim deadline = Date.Now.AddSeconds(10)
        While Not IO.File.Exists(opened) AndAlso Date.Now < deadline
            Threading.Thread.Sleep(50)
        End While
        Using client As New Net.Http.HttpClient
            ' The preview HTML-encodes its text, so decoding lets quotes in a cancel reason match
            ' literally.
            Return Net.WebUtility.HtmlDecode(client.GetStringAsync(IO.File.ReadAllText(opened)).Result)
        End Using
    End Function

    ''' <summary>
    ''' 1 × 1000000 + 2 × 50000 = 1100000, which is the total the preview assertions expect.
    ''' </summary>
    Private Shared Function NewInvoice(series As String, buyer As String) As InputTaoHoaDonDienTu_data
        Return New InputTaoHoaDonDienTu_data With {
            .inv_invoiceSeries = series, .inv_invoiceIssuedDate = #2026-12-15#, .inv_currencyCode = "VND", .inv_exchangeRate = 1,
            .inv_buyerDisplayName = buyer, .inv_paymentMethodName = "TM/CK",
            .details = New List(Of InputTaoHoaDonThayThe_data_details) From {
                New InputTaoHoaDonThayThe_data_details With {.tab_id = "TAB00188", .data = New List(Of InputTaoHoaDonThayThe_data_details_data) From {
                    New InputTaoHoaDonThayThe_data_details_data With {.stt_rec0 = "1", .inv_itemName = "Học phí", .inv_quantity = 1, .inv_unitPrice = 1000000, .inv_TotalAmount = 1000000},
                    New InputTaoHoaDonThayThe_data_details_data With {.stt_rec0 = "2", .inv_itemName = "Tiền sách", .inv_quantity = 2, .inv_unitPrice = 50000, .inv_TotalAmount = 100000}}}}}
    End Function

    Private Shared Function Create(series As String, Optional buyer As String = "Nguyễn Văn A") As HoaDonDienTu_Result_data
        Dim saved = TaoHoaDon(New InputTaoHoaDonDienTu With {.editmode = 1, .data = New List(Of InputTaoHoaDonDienTu_data) From {NewInvoice(series, buyer)}})
        Assert.True(saved.ok, saved.error)
        Return saved.data
    End Function

    <Fact>
    Public Sub GetTokenReturnsTheIssuedTokenAndEmptyForARefusedAccount()
        Dim token = GetToken()
        Assert.NotEqual("", token)
        Assert.Equal(token, gToken)
        ' First the server is made to refuse the built-in password. Then a password containing
        ' quotes and a backslash checks that it survives being put into the login JSON.
        Dim builtIn = gMatKhau
        MInvoiceStandIn.AcceptedPassword = "another password"
        Try
            Assert.Equal("", GetToken())
            gMatKhau = "mật ""khẩu"" \ mới"
            MInvoiceStandIn.AcceptedPassword = gMatKhau
            Assert.NotEqual("", GetToken())
        Finally
            gMatKhau = builtIn
            MInvoiceStandIn.AcceptedPassword = builtIn
        End Try
    End Sub

    <Fact>
    Public Sub GetApiLogsInWhenItHasNoTokenAndSendsTheToken()
        ' A token the server never issued gets a 401, which the test expects to surface as a
        ' WebException. An empty gToken instead makes the call log in first and keep the new
        ' token.
        gToken = "not issued"
        Assert.Throws(Of Net.WebException)(Sub() Create("1C26TMA"))
        gToken = ""
        Create("1C26TMA")
        Assert.NotEqual("", gToken)
    End Sub

    <Fact>
    Public Sub TaoHoaDonNumbersEachSeriesFromOne()
        ' Series 1C26TNB is used by no other test, so its numbers start at 1.
        Dim first = Create("1C26TNB")
        Dim second = Create("1C26TNB")
        Assert.Equal(1, first.inv_invoiceNumber)
        Assert.Equal(2, second.inv_invoiceNumber)
        Assert.NotEqual(first.inv_InvoiceAuth_id, second.inv_InvoiceAuth_id)
    End Sub

    <Fact>
    Public Sub TaoHoaDonSendsAmountsAboveSixteenMillionExactly()
        ' Both amounts exceed 2^24 = 16777216, past which a Single cannot hold every integer
        ' (123456789 would become 123456792). The page must therefore show exactly 123456789 +
        ' 100000 = 123556789.
        Dim invoice = NewInvoice("1C26TLN", "Lê Văn C")
        invoice.details(0).data(0).inv_unitPrice = 123456789
        invoice.details(0).data(0).inv_TotalAmount = 123456789
        Dim saved = TaoHoaDon(New InputTaoHoaDonDienTu With {.editmode = 1, .data = New List(Of InputTaoHoaDonDienTu_data) From {invoice}})
        Assert.Contains("Total: 123556789", PreviewPage(saved.data.inv_InvoiceAuth_id))
    End Sub

    <Fact>
    Public Sub TaoHoaDonSignCreatesASignedInvoice()
        Dim saved = TaoHoaDonSign(New InputTaoHoaDonDienTu With {.editmode = 1, .data = New List(Of InputTaoHoaDonDienTu_data) From {NewInvoice("1C26TKY", "Trần Thị B")}})
        Assert.True(saved.ok, saved.error)
        Assert.Contains("State: signed", PreviewPage(saved.data.inv_InvoiceAuth_id))
    End Sub

    <Fact>
    Public Sub InHoaDonOpensThePreviewOfTheInvoice()
        Dim saved = Create("1C26TIN", "Lê Văn C")
        Dim page = PreviewPage(saved.inv_InvoiceAuth_id)
        Assert.Contains("Invoice 1C26TIN No. " & saved.inv_invoiceNumber, page)
        Assert.Contains("Lê Văn C", page)
        Assert.Contains("Tiền sách", page)
        Assert.Contains("Total: 1100000", page)
        Assert.Contains("State: not signed", page)
    End Sub

    <Fact>
    Public Sub TaoHoaDonThayTheReplacesAKnownOriginalOnly()
        Dim original = Create("1C26TTT")
        Dim replacement = NewInvoice("1C26TTT", "Phạm Văn D")
        ' The replacement names the original by its inv_InvoiceAuth_id, and the original's page
        ' must then name the replacement's number. An id the server never issued must give ok
        ' False, not an exception.
        replacement.inv_originalId = original.inv_InvoiceAuth_id
        Dim saved = TaoHoaDonThayThe(New InputTaoHoaDonThayThe With {.data = New List(Of InputTaoHoaDonThayThe_data) From {replacement}})
        Assert.True(saved.ok, saved.error)
        Assert.Contains("State: replaced by invoice " & saved.data.inv_invoiceNumber, PreviewPage(original.inv_InvoiceAuth_id))

        replacement.inv_originalId = Guid.NewGuid().ToString()
        Assert.False(TaoHoaDonThayThe(New InputTaoHoaDonThayThe With {.data = New List(Of InputTaoHoaDonThayThe_data) From {replacement}}).ok)
    End Sub

    <Fact>
    Public Sub SuaHoaDonChangesTheStoredInvoice()
        Dim saved = Create("1C26TSU")
        Dim edited = NewInvoice("1C26TSU", "Hoàng Thị E")
        ' The edit carries the stored id, and the new buyer must show on the page for that same
        ' id.
        edited.inv_InvoiceAuth_id = saved.inv_InvoiceAuth_id
        Dim result = SuaHoaDon(New InputTaoHoaDonDienTu With {.editmode = 2, .data = New List(Of InputTaoHoaDonDienTu_data) From {edited}})
        Assert.True(result.ok, result.error)
        Assert.Contains("Buyer: Hoàng Thị E", PreviewPage(saved.inv_InvoiceAuth_id))
    End Sub

    <Fact>
    Public Sub XoaHoaDonCancelsAKnownInvoiceOnly()
        Dim saved = Create("1C26TXO")
        ' Quotes and a backslash in the reason check that the cancel fields reach the server
        ' unaltered.
        Assert.True(XoaHoaDon(saved.inv_InvoiceAuth_id, "01/2026", "2026-12-15", "Sai ""mã số thuế"" \ MST").ok)
        Assert.Contains("State: cancelled by document 01/2026 of 2026-12-15: Sai ""mã số thuế"" \ MST", PreviewPage(saved.inv_InvoiceAuth_id))
        Assert.False(XoaHoaDon(Guid.NewGuid().ToString(), "02/2026", "2026-12-15", "").ok)
    End Sub

End Class
