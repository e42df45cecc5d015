' Stand-in for the M-Invoice server, written from mdlCommon's calls: login, save (create or
' edit), save and sign, replacement, cancel and print preview. Not the real service.
Public Module MInvoiceStandIn
    ''' <summary>
    ''' The one account it accepts: mdlCommon's by default; a test may set another.
    ''' </summary>
    Public AcceptedUser As String = gTaiKhoan
    Public AcceptedPassword As String = gMatKhau
    Public AcceptedUnit As String = gMaDonVi

    Private Class StoredInvoice
        Public Data As InputTaoHoaDonThayThe_data
        Public Number As Integer
        Public Signed As Boolean
        Public ReplacedBy As Integer
        Public Cancel As JObject
    End Class

    Private ReadOnly Authorizations As New HashSet(Of String)
    Private ReadOnly Invoices As New Dictionary(Of String, StoredInvoice)
    Private ReadOnly LastNumbers As New Dictionary(Of String, Integer)

    Public Function Answer(request As HttpListenerRequest, path As String, body As String) As Object
        If path = "/api/Account/Login" Then Return Login(JObject.Parse(body))
        If path = "/api/Invoice/Preview" Then Return Preview(request.QueryString("id").Trim("{"c, "}"c))
        If Not Authorizations.Contains(request.Headers("Authorization")) Then Return 401
        Select Case path
            Case "/api/InvoiceAPI/Save"
                Dim input = JsonConvert.DeserializeObject(Of InputTaoHoaDonDienTu)(body)
                If input.editmode = 1 Then Return Create(input.data, False)
                If input.editmode = 2 Then Return Edit(input.data)
                Return Failed("editmode must be 1 (create) or 2 (edit)")
            Case "/api/InvoiceAPI/SaveSign"
                Return Create(JsonConvert.DeserializeObject(Of InputTaoHoaDonDienTu)(body).data, True)
            Case "/api/InvoiceAPI/ThayThe"
                Return Replace(JsonConvert.DeserializeObject(Of InputTaoHoaDonThayThe)(body).data)
            Case "/api/Invoice/xoaboHD"
                Return Cancel(JObject.Parse(body))
        End Select
        Return 404
    End Function

    Private Function Login(account As JObject) As Object
        If account.Value(Of String)("username") <> AcceptedUser OrElse account.Value(Of String)("password") <> AcceptedPassword _
            OrElse account.Value(Of String)("ma_dvcs") <> AcceptedUnit Then Return 401
        Dim issued As New Token With {.Access_token = Guid.NewGuid().ToString("N")}
        Authorizations.Add("Bear " & issued.Access_token & ";" & AcceptedUnit)
        Return issued
    End Function

    Private Function Failed(message As String) As OutputHoaDonDienTu
        Return New OutputHoaDonDienTu With {.ok = False, .error = message}
    End Function

    ''' <summary>
    ''' Stores each invoice under a new id with the next number of its series; answers the last.
    ''' </summary>
    Private Function Create(data As IEnumerable(Of InputTaoHoaDonThayThe_data), signed As Boolean) As OutputHoaDonDienTu
        If data.Any(Function(invoice) String.IsNullOrEmpty(invoice.inv_invoiceSeries)) Then Return Failed("inv_invoiceSeries is empty")
        Dim saved As HoaDonDienTu_Result_data = Nothing
        For Each invoice In data
            Dim number = LastNumbers.GetValueOrDefault(invoice.inv_invoiceSeries) + 1
            LastNumbers(invoice.inv_invoiceSeries) = number
            saved = New HoaDonDienTu_Result_data With {.inv_InvoiceAuth_id = Guid.NewGuid().ToString(), .inv_invoiceNumber = number}
            Invoices(saved.inv_InvoiceAuth_id) = New StoredInvoice With {.Data = invoice, .Number = number, .Signed = signed}
        Next
        Return New OutputHoaDonDienTu With {.ok = True, .data = saved}
    End Function

    ''' <summary>
    ''' Replaces the stored invoices named by inv_InvoiceAuth_id; each keeps its number and state.
    ''' </summary>
    Private Function Edit(data As List(Of InputTaoHoaDonDienTu_data)) As OutputHoaDonDienTu
        Dim unknown = data.FirstOrDefault(Function(invoice) Not Invoices.ContainsKey(If(invoice.inv_InvoiceAuth_id, "")))
        If unknown IsNot Nothing Then Return Failed("unknown inv_InvoiceAuth_id " & unknown.inv_InvoiceAuth_id)
        Dim saved As HoaDonDienTu_Result_data = Nothing
        For Each invoice In data
            Invoices(invoice.inv_InvoiceAuth_id).Data = invoice
            saved = New HoaDonDienTu_Result_data With {.inv_InvoiceAuth_id = invoice.inv_InvoiceAuth_id, .inv_invoiceNumber = Invoices(invoice.inv_InvoiceAuth_id).Number}
        Next
        Return New OutputHoaDonDienTu With {.ok = True, .data = saved}
    End Function

    Private Function Replace(data As List(Of InputTaoHoaDonThayThe_data)) As OutputHoaDonDienTu
        Dim unknown = data.FirstOrDefault(Function(invoice) Not Invoices.ContainsKey(If(invoice.inv_originalId, "")))
        If unknown IsNot Nothing Then Return Failed("unknown inv_originalId " & unknown.inv_originalId)
        Dim saved As OutputHoaDonDienTu = Nothing
        For Each invoice In data
            saved = Create({invoice}, False)
            If Not saved.ok Then Return saved
            Invoices(invoice.inv_originalId).ReplacedBy = saved.data.inv_invoiceNumber
        Next
        Return saved
    End Function

    Private Function Cancel(request As JObject) As OutXoaHoaDon
        Dim invoice As StoredInvoice = Nothing
        If Not Invoices.TryGetValue(request.Value(Of String)("inv_InvoiceAuth_id"), invoice) Then
            Return New OutXoaHoaDon With {.ok = False, .error = "unknown inv_InvoiceAuth_id " & request.Value(Of String)("inv_InvoiceAuth_id")}
        End If
        invoice.Cancel = request
        Return New OutXoaHoaDon With {.ok = True}
    End Function

    Private Function Preview(id As String) As Object
        Dim invoice As StoredInvoice = Nothing
        If Not Invoices.TryGetValue(id, invoice) Then Return 404
        Dim d = invoice.Data
        Dim state = If(invoice.Signed, "signed", "not signed")
        If invoice.ReplacedBy > 0 Then state = "replaced by invoice " & invoice.ReplacedBy
        If invoice.Cancel IsNot Nothing Then
            state = "cancelled by document " & invoice.Cancel.Value(Of String)("sovb") & " of " & invoice.Cancel.Value(Of String)("ngayvb") & ": " & invoice.Cancel.Value(Of String)("ghi_chu")
        End If
        Dim page As New Text.StringBuilder("<html><body>")
        page.Append($"<h1>Invoice {WebUtility.HtmlEncode(d.inv_invoiceSeries)} No. {invoice.Number}</h1>")
        page.Append($"<p>Date: {d.inv_invoiceIssuedDate:yyyy-MM-dd}</p><p>Buyer: {WebUtility.HtmlEncode(d.inv_buyerDisplayName)}</p>")
        page.Append("<table><tr><th>Item</th><th>Quantity</th><th>Price</th><th>Amount</th></tr>")
        Dim total As Double = 0
        For Each line In If(d.details, New List(Of InputTaoHoaDonThayThe_data_details)).SelectMany(Function(tab) If(tab.data, New List(Of InputTaoHoaDonThayThe_data_details_data)))
            page.Append($"<tr><td>{WebUtility.HtmlEncode(line.inv_itemName)}</td><td>{line.inv_quantity}</td><td>{line.inv_unitPrice}</td><td>{line.inv_TotalAmount}</td></tr>")
            total += line.inv_TotalAmount
        Next
        page.Append($"</table><p>Total: {total}</p><p>State: {WebUtility.HtmlEncode(state)}</p></body></html>")
        Return page.ToString()
    End Function
End Module
