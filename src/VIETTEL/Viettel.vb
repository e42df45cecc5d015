Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports Newtonsoft
Imports RestSharp
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Data.Common

Namespace VIETTEL
''' <summary>
''' Holds login settings, seller details and an error lookup table for the invoice service. Each
''' request helper logs in again before sending.
''' </summary>
Public Module mdlCommonViettel

    ''' <summary>
    ''' Credentials posted to /auth/login by GetToken, each escaped with JsonConvert.ToString.
    ''' </summary>
    Public UserViettel As String = "0000000000"
    Public PassViettel As String = "<password>"
    Public APILinkViettel As String = "https://api-vinvoice.viettel.vn"
    Public Const CodeTaxViettel As String = "0000000000" ''mã số thuế
    Public Const CertificateSerial As String = "<certificate-serial>"
    ''' <summary>
    ''' Holds a complete cookie pair such as access_token=abc. GetToken sets it and the request
    ''' helpers send it as the Cookie header; it is overwritten on every request.
    ''' </summary>
    Private access_token As String = ""

    ''' <summary>
    ''' Built once when the module is first used. Rows are keyed by ERROR_CODE text and cover both
    ''' HTTP statuses and service error names; if LoadDataErro fails, this is Nothing.
    ''' </summary>
    Public dtError As DataTable = LoadDataErro()
    ''thông tin người bán
    Public sellerAddressLine As String = "123 Đường Mẫu, Quận Mẫu"
    Public sellerBankAccount As String = ""
    Public sellerBankName As String = ""
    Public sellerEmail As String = "contact@seller.example"
    Public sellerLegalName As String = "ĐƠN VỊ MẪU"
    Public sellerPhoneNumber As String = "0900000000"
    Public invoiceType As String = "2"
    Public templateCode As String = "2/001"
    Public invoiceSeries As String = "C24TTD"
    Public sellerFaxNumber As String = "0000000000"
    Public sellerWebsite As String = ""


#Region "Hàm lấy token của viettel"
    ''' <summary>
    ''' Posts the credentials, parses access_token from the reply and stores it as a cookie pair.
    ''' Nothing is caught here, so a failed login, or a null reply that leaves res as Nothing,
    ''' propagates to the caller of the request helper.
    ''' </summary>
    Private Sub GetToken()

        Dim strLogin As String
        Dim bReadToken As Boolean = True '' hàm API lấy token và gửi hóa đơn đạng phân chia thành 2 trương hợp, nếu gọi lấy token thì truyền lên true, ngược lại truyền false
        Dim pContentType As String = "application/json"
        Dim urlLogin As String = APILinkViettel + "/auth/login"
        Dim keyMethodPost As String = "POST"
        ''gọi API lay token 
        strLogin = CallApiGetToken(urlLogin, "{""username"":" + JsonConvert.ToString(UserViettel) + ",""password"":" + JsonConvert.ToString(PassViettel) + "}", keyMethodPost, pContentType)
        Dim res As responseGetAccessToken = JsonConvert.DeserializeObject(Of responseGetAccessToken)(strLogin)
        ' For example, a reply {"access_token":"abc"} sets access_token to access_token=abc.
        access_token = "access_token=" + res.access_token
    End Sub

    ''' <summary>
    ''' Plain request without the cookie, used for the login itself. The body is written only when
    ''' pzData is non-empty and the timeout is 30 seconds. An error status throws a WebException
    ''' from GetResponse, because nothing here catches it.
    ''' </summary>
    Public Function CallApiGetToken(ByVal pzUrl As String, pzData As String, pzMethod As String, pzContentType As String) _
                As String
        InitiateSSLTrust()
        Dim request As HttpWebRequest = WebRequest.Create(pzUrl)
        request.ContentType = pzContentType
        request.Method = pzMethod
        request.Timeout = 30000
        If Not String.IsNullOrEmpty(pzData) Then
            ' StreamWriter writes UTF-8 without a byte-order mark, and Using closes the request
            ' stream before GetResponse is called.
            Using streamWriter = New StreamWriter(request.GetRequestStream())
                streamWriter.Write(pzData)
                streamWriter.Flush()
                streamWriter.Close()
            End Using
        End If

        Dim HttpWResponse As HttpWebResponse = request.GetResponse()
        Dim HttpWResponseStr As String = String.Empty
        Using streamReader = New StreamReader(HttpWResponse.GetResponseStream())
            HttpWResponseStr = streamReader.ReadToEnd()
        End Using
        Return HttpWResponseStr
    End Function


    ''' <summary>
    ''' Builds the lookup table with four columns: code, Vietnamese description, cause and handling,
    ''' all stored as text. Numeric statuses must therefore be looked up as strings such as "404".
    ''' </summary>
    Public Function LoadDataErro() As DataTable
        Try
            Dim dtErro As New DataTable
            dtErro.Columns.Add("ERROR_CODE")
            dtErro.Columns.Add("DESCRIPTION_VI")
            dtErro.Columns.Add("NGUYEN_NHAN")
            dtErro.Columns.Add("CACH_XU_LY")

            dtErro.Rows.Add("200", "Request Thành công", "", "")
            dtErro.Rows.Add("201", "Request Thành công", "", "")
            dtErro.Rows.Add("429", "Quá nhiều requests", "", "")
            dtErro.Rows.Add("401", "Không được cấp quyền", "", "")
            dtErro.Rows.Add("404", "Không tìm thấy", "Sai địa chỉ IP, port, URL", "Kiểm tra lại URL")
            dtErro.Rows.Add("403", "Không có quyền truy cập", "Sai địa chỉ IP, port, URL", "Kiểm tra lại URL")
            dtErro.Rows.Add("400", "Dữ liệu đầu vào sai", "Dữ liệu đầu vào chưa đúng chuẩn của Viettel", "")
            dtErro.Rows.Add("413", "Dữ liệu quá lớn", "", "")
            dtErro.Rows.Add("415", "Content type sai so với Method", "Gửi sai content-type/accept", "Kiểm tra lại giữa content-type với method")
            dtErro.Rows.Add("422", "Dữ liệu không thể xử lý", "", "")
            dtErro.Rows.Add("503", "Dịch vụ gián đoạn", "", "")
            dtErro.Rows.Add("500", "Có lỗi xảy ra với server", "Sai User/pass/Chưa cấu hình IP cho user", "Kiểm tra lại user/pass")

            dtErro.Rows.Add("DONOT_HAVE_PERMISSION", "Bạn không có quyền", "", "")
            dtErro.Rows.Add("TEMPLATE_NOT_FOUND", "Không tìm thấy mẫu hóa đơn", "", "")
            dtErro.Rows.Add("OUT_OF_INVOICE_NO", "Hết số hóa đơn", "", "")

            dtErro.Rows.Add("INVOICE_ISSUED_DATE_OVER_CURRENT_TIME", "Ngày lập hóa đơn không được vượt quá ngày hiện tại", "", "")
            dtErro.Rows.Add("INVOICE_ISSUED_DATE_INVALID", "Ngày lập hóa đơn không hợp lệ", "", "")
            dtErro.Rows.Add("PAYMENT_TYPE_NAME_NULL", "Loại thanh toán không được để trống", "", "")
            dtErro.Rows.Add("SUM_OF_TOTAL_LINE_AMOUNT_WITHOUT_TAX_NULL", "Tổng tiền trước thuế không được bỏ trống", "", "")
            dtErro.Rows.Add("TOTAL_AMOUNT_WITH_TAX_IN_WORDS_NULL", "Tổng tiền sau thuế bằng chữ không được để trống", "", "")
            dtErro.Rows.Add("TOTAL_AMOUNT_WITHOUT_TAX_NULL", "Tổng tiền trước thuế không được để trống", "", "")
            dtErro.Rows.Add("TOTAL_TAX_AMOUNT_NULL", "Tổng tiền thuế không được để trống", "", "")
            dtErro.Rows.Add("TOTAL_AMOUNT_WITH_TAX_NULL", "Tổng tiền sau thuế không được để trống", "", "")
            dtErro.Rows.Add("ORIGINAL_INVOICE_ID_NULL", "Định danh hóa đơn gốc không được bỏ trống", "", "")
            dtErro.Rows.Add("00084", "Hóa đơn gốc không tồn tại", "", "")
            dtErro.Rows.Add("00099", "Ngày phát hành của hóa đơn gốc null", "", "")
            dtErro.Rows.Add("ADDITIONAL_REFERENCE_DATE_INVALID", "Ngày thỏa thuận không hợp lệ", "", "")
            dtErro.Rows.Add("ADDITIONAL_REFERENCE_DESC_NULL", "Tên văn bản thỏa thuận không được để trống", "", "")
            dtErro.Rows.Add("NO_RECORD_FOUND", "Hóa đơn không tồn tại trên hệ thống", "", "")
            Return dtErro
        Catch ex As Exception

        End Try
        ' Reached only when building the table throws.
        Return Nothing
    End Function

#End Region

#Region "Hàm Gọi API Viettel"
    ''' <summary>
    ''' Logs in again, then sends the request with the cookie. The caller receives either the raw
    ''' body or a JSON object with errorCode and description. An HTTP error gives its numeric status
    ''' plus the message and server body, e.g. {"errorCode": 404, ...}, and any other failure inside
    ''' the Try gives 400. Login and request-body failures happen before the Try and propagate.
    ''' </summary>
    Public Function webRequestViettel(ByVal pzUrl As String, pzData As String, pzMethod As String, pzContentType As String) _
                As String
        GetToken()
        InitiateSSLTrust()
        Dim request As HttpWebRequest = WebRequest.Create(pzUrl)
        request.ContentType = pzContentType
        request.Method = pzMethod
        request.Headers.Add("Cookie", access_token)
        request.Timeout = 30000
        If Not String.IsNullOrEmpty(pzData) Then
            Using streamWriter = New StreamWriter(request.GetRequestStream())
                streamWriter.Write(pzData)
                streamWriter.Flush()
                streamWriter.Close()
            End Using
        End If
        Try
            Dim HttpWResponse As HttpWebResponse = request.GetResponse()

            Dim HttpWResponseStr As String = String.Empty
            Using streamReader = New StreamReader(HttpWResponse.GetResponseStream())
                HttpWResponseStr = streamReader.ReadToEnd()
            End Using
            Return HttpWResponseStr
        Catch ex As WebException When ex.Response IsNot Nothing
            Using streamReader = New StreamReader(ex.Response.GetResponseStream())
                ' The status is written as a bare number while description is escaped with
                ' JsonConvert.ToString, so the result stays valid JSON even when the server body
                ' contains quotes.
                Return "{""errorCode"": " & CInt(CType(ex.Response, HttpWebResponse).StatusCode) & ",""description"": " + JsonConvert.ToString(ex.Message + " " + streamReader.ReadToEnd()) + "}"
            End Using
        Catch ex As Exception
            Return "{""errorCode"": 400,""description"": " + JsonConvert.ToString(ex.Message) + "}"
        End Try

    End Function
    ''' <summary>
    ''' Same login-then-send flow through RestSharp. The request method is POST here whatever
    ''' pzMethod holds, and the body is returned as received for any status, without the errorCode
    ''' wrapping done by webRequestViettel.
    ''' </summary>
    Public Function RestSharpRequestViettel(ByVal pzUrl As String, pzData As String, pzMethod As String, pzContentType As String) As String
        GetToken()
        InitiateSSLTrust()
        'Create the client object
        Dim _client = New RestSharp.RestClient(pzUrl)
        _client.Timeout = -1
        'Create the request object
        Dim _request = New RestSharp.RestRequest(Method.POST)
        _request.AddHeader("Cookie", access_token)
        _request.AddHeader("Content-Type", pzContentType)
        ' In RestSharp the name of a RequestBody parameter is used as its content type, so
        ' pzContentType is passed as the name.
        _request.AddParameter(pzContentType, pzData, ParameterType.RequestBody)
        ' Execute does not throw on transport or HTTP errors; they are recorded on the response,
        ' and only Content is passed back.
        Dim response As IRestResponse = _client.Execute(_request)
        Dim jsonResponseString As String = response.Content

        Return jsonResponseString
    End Function

    ''' <summary>
    ''' Changes process-wide ServicePointManager settings that apply to every later HttpWebRequest
    ''' in the process. If the runtime rejects a protocol flag, the exception is swallowed and the
    ''' earlier settings stay in effect.
    ''' </summary>
    Public Sub InitiateSSLTrust()
        Try
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Ssl3 Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
        Catch ex As Exception

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Converts to UTF-8 bytes and then to Base64, e.g. abc becomes YWJj; Base64Decode reverses
    ''' this.
    ''' </summary>
    Public Function Base64Encode(ByVal plainText As String) As String
        Dim MyByte As Byte() = Encoding.UTF8.GetBytes(plainText)
        Return Convert.ToBase64String(MyByte)
    End Function
    Public Function Base64Decode(ByVal base64EncodedData As String) As String
        ' Throws FormatException when the input is not valid Base64.
        Dim Mybyte As Byte() = Convert.FromBase64String(base64EncodedData)
        Return Encoding.UTF8.GetString(Mybyte)
    End Function
End Module

''' <summary>
''' Class hiển thị file invoice by listId
''' </summary>
Public Class ZipFileResponse
    ''' <summary>
    ''' 0 thành công
    ''' </summary>
    Public Property errorCode As String

    Public Property description As String
    Public Property fileName As String
    ''' <summary>
    ''' Newtonsoft reads a Base64 string in the JSON into this byte array.
    ''' </summary>
    Public Property fileToBytes As Byte()
    Public Property paymentStatus As Boolean

End Class
''' <summary>
''' Same fields as ZipFileResponse except paymentStatus.
''' </summary>
Public Class PDFFileResponse
    ''' <summary>
    ''' errorCode is text, so a numeric errorCode in the JSON becomes a string in the same form as
    ''' the ERROR_CODE entries in dtError.
    ''' </summary>
    Public Property errorCode As String

    Public Property description As String
    Public Property fileName As String
    Public Property fileToBytes As Byte()
End Class
End Namespace
