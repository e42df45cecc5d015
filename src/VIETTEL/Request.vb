' Plain data holders with no logic: Request carries one result record beside its error code and
' description.
Namespace VIETTEL
Public Class Request
    Public Property errorCode As String
    Public Property description As String
    Public Property result As result
End Class
Public Class result
    Public Property supplierTaxCode As String
    Public Property invoiceNo As String
    Public Property transactionID As String
    Public Property reservationCode As String
    ''' <summary>
    ''' Kept as a string, so no date parsing or format check happens here.
    ''' </summary>
    Public Property issueDate As String
End Class
End Namespace
