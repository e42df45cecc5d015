Imports Newtonsoft.Json
Imports System.Net
Imports API.API

Namespace API

    ''' <summary>
    ''' Receives the login reply. Newtonsoft matches JSON property names case-insensitively, so an
    ''' access_token field in the body lands in Access_token.
    ''' </summary>
    Public Class Token
        ''' <summary>
        ''' Starts as an empty string, so a reply without the field yields "" rather than Nothing.
        ''' </summary>
        Private mToken As String = ""

        Public Property Access_token As String
            Get
                Return mToken
            End Get
            Set(value As String)
                mToken = value
            End Set
        End Property
    End Class
End Namespace
Public Module mdlCommon

    ''' <summary>
    ''' Shared login state for every call in this module. Paths are appended to gApiLink starting
    ''' with "/", so the base is kept without a trailing slash.
    ''' </summary>
    Public gTaiKhoan As String = "demo_user"
    Public gMatKhau As String = "<password>"
    ''' <summary>
    ''' The unit code is sent twice: as ma_dvcs in the login body and after the token in every
    ''' Authorization header built by GetApi.
    ''' </summary>
    Public Const gMaDonVi As String = "VP"
    ''' <summary>
    ''' Filled by GetToken and read by GetApi. Once it is non-empty, it is reused for all later
    ''' calls through GetApi.
    ''' </summary>
    Public gToken As String = ""
    Public gApiLink As String = "https://tenant.minvoice.example"

    ''' <summary>
    ''' Logs in, stores the token in gToken and returns it. Any exception is swallowed, "" is
    ''' returned and gToken keeps its earlier value, so callers must test for an empty result.
    ''' </summary>
    Public Function GetToken() As String
        Try

            Dim request As WebRequest = WebRequest.Create(New Uri(gApiLink + "/api/Account/Login"))

            'Body your web api
            Dim myParameters As String = "{" + """username""" + ":" + JsonConvert.ToString(gTaiKhoan) + "," + """password""" + ":" + JsonConvert.ToString(gMatKhau) + "," + """ma_dvcs""" + ":" + JsonConvert.ToString(gMaDonVi) + "}"

            ' The body above quotes and escapes each value with JsonConvert.ToString. It is
            ' encoded to UTF-8 here so that ContentLength counts bytes, since Vietnamese letters
            ' take more than one byte each.
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(myParameters)
            request.Method = "POST"
            request.ContentType = "application/json;charset=UTF-8"
            request.ContentLength = data.Length

            ' The body must be written and the stream closed before GetResponse sends the request.
            Dim newStream As IO.Stream = request.GetRequestStream()
            newStream.Write(data, 0, data.Length)
            newStream.Flush()
            newStream.Close()
            Dim responText As String
            Using response As WebResponse = request.GetResponse()
                Dim responStream As IO.Stream = response.GetResponseStream()
                Dim reader As New IO.StreamReader(responStream)
                responText = reader.ReadToEnd()
                reader.Close()
                responStream.Close()
            End Using

            Dim tk As Token = JsonConvert.DeserializeObject(Of Token)(responText)
            ' A null deserialization result clears gToken rather than leaving an older token in
            ' place.
            If IsNothing(tk) Then
                gToken = ""
            Else
                gToken = tk.Access_token
            End If
            Return gToken
        Catch ex As Exception

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Shared POST path for the invoice calls: it logs in on first use, sends Json with the token
    ''' header and returns the raw response body. A non-success status surfaces as a WebException
    ''' from GetResponse and is rethrown to the caller.
    ''' </summary>
    Public Function GetApi(Url As String, Json As String) As String
        Try
            ' GetToken returns "" on failure, and the request is then still sent with an empty
            ' token.
            If gToken = "" Then GetToken()
            Dim request As WebRequest = WebRequest.Create(New Uri(Url))
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(Json)
            request.Method = "POST"
            request.ContentType = "application/json"
            request.ContentLength = data.Length
            ' The header value ends with the token, a semicolon and the unit code, e.g. token abc
            ' gives ...abc;VP.
            request.Headers.Add("Authorization: Bear " + gToken + ";" + gMaDonVi)
            Dim newStream As IO.Stream = request.GetRequestStream()
            newStream.Write(data, 0, data.Length)
            newStream.Flush()
            newStream.Close()
            Using response As WebResponse = request.GetResponse()
                Dim responStream As IO.Stream = response.GetResponseStream()
                Dim reader As New IO.StreamReader(responStream)
                Dim responText As String = reader.ReadToEnd()
                reader.Close()
                responStream.Close()
                Return responText
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function TaoHoaDon(ByVal obj As InputTaoHoaDonDienTu) As OutputHoaDonDienTu
        Try
            ' Serializes obj with default Newtonsoft settings, so property names go out exactly as
            ' declared on InputTaoHoaDonDienTu.
            Dim Url As String = gApiLink + "/api/InvoiceAPI/Save"
            Dim Json As String = JsonConvert.SerializeObject(obj)
            Dim responText As String = GetApi(Url, Json)
            Return JsonConvert.DeserializeObject(Of OutputHoaDonDienTu)(responText)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function TaoHoaDonSign(ByVal obj As InputTaoHoaDonDienTu) As OutputHoaDonDienTu
        Try
            ' Same flow as TaoHoaDon, but against the SaveSign endpoint.
            Dim Url As String = gApiLink + "/api/InvoiceAPI/SaveSign"
            Dim Json As String = JsonConvert.SerializeObject(obj)
            Dim responText As String = GetApi(Url, Json)
            Return JsonConvert.DeserializeObject(Of OutputHoaDonDienTu)(responText)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Sub InHoaDon(ByVal inv_InvoiceAuth_id As String)
        Try
            ' The id is wrapped in braces in the query, e.g. 123 becomes Preview?id={123}. The
            ' page opens in the default browser, which needs UseShellExecute, and no token header
            ' is sent because GetApi is not used.
            Dim Url As String = gApiLink + "/api/Invoice/Preview?id={" + inv_InvoiceAuth_id + "}"
            Process.Start(New ProcessStartInfo(Url) With {.UseShellExecute = True})
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Function TaoHoaDonThayThe(ByVal obj As InputTaoHoaDonThayThe) As OutputHoaDonDienTu
        Try
            ' Replacement invoices use their own input type but decode into the same
            ' OutputHoaDonDienTu as TaoHoaDon.
            Dim Url As String = gApiLink + "/api/InvoiceAPI/ThayThe"
            Dim Json As String = JsonConvert.SerializeObject(obj)
            Dim responText As String = GetApi(Url, Json)
            Return JsonConvert.DeserializeObject(Of OutputHoaDonDienTu)(responText)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function SuaHoaDon(ByVal obj As InputTaoHoaDonDienTu) As OutputHoaDonDienTu
        Try
            ' Posts to the same Save endpoint with the same serialization as TaoHoaDon.
            Dim Url As String = gApiLink + "/api/InvoiceAPI/Save"
            Dim Json As String = JsonConvert.SerializeObject(obj)
            Dim responText As String = GetApi(Url, Json)
            Return JsonConvert.DeserializeObject(Of OutputHoaDonDienTu)(responText)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function XoaHoaDon(ByVal inv_InvoiceAuth_id As String, sovb As String, ngayvb As String, ghi_chu As String) As OutXoaHoaDon
        Try
            Dim Url As String = gApiLink + "/api/Invoice/xoaboHD"
            ' Each argument is escaped by JsonConvert.ToString, so quotes in ghi_chu cannot break
            ' the body. ngayvb goes out as whatever text the caller passes, with no date
            ' formatting.
            Dim Json As String = "{" + """inv_InvoiceAuth_id""" + ":" + JsonConvert.ToString(inv_InvoiceAuth_id) + "," + """inv_InvoiceAuth_id""" + ":" + JsonConvert.ToString(inv_InvoiceAuth_id) + "," + """sovb""" + ":" + JsonConvert.ToString(sovb) + "," + """ngayvb""" + ":" + JsonConvert.ToString(ngayvb) + "," + """ghi_chu""" + ":" + JsonConvert.ToString(ghi_chu) + "}"
            Dim responText As String = GetApi(Url, Json)
            Return JsonConvert.DeserializeObject(Of OutXoaHoaDon)(responText)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Module
