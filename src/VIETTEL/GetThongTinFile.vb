' Plain data holder with an error code, a description, a transaction id and a list of result
' records.
Namespace VIETTEL
Public Class GetThongTinFile
    Public Property errorCode As String
    Public Property description As String
    Public Property transactionUuid As String
    Public Property result As List(Of result)
End Class
End Namespace
