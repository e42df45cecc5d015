Namespace VIETTEL
''' <summary>
''' Holds one invoice's parts as auto-implemented properties with no initializers, so every nested
''' object and list is Nothing until a caller assigns it; code that reads itemInfo or taxBreakdowns
''' must handle Nothing as well as an empty list.
''' </summary>
Public Class ObjInvoiceInfo
    Public Property generalInvoiceInfo As generalInvoiceInfo
    Public Property sellerInfo As SellerInfo
    Public Property buyerInfo As BuyerInfo
    Public Property extAttribute As List(Of extAttribute)
    Public Property payments As List(Of payments)
    Public Property deliveryInfo As List(Of deliveryInfo)
    Public Property itemInfo As List(Of ItemInfo)
    Public Property discountItemInfo As List(Of discountItemInfo)
    Public Property summarizeInfo As SummarizeInfo
    Public Property taxBreakdowns As List(Of TaxBreakdowns)
    Public Property metadata As List(Of metadata)
    Public Property meterReading As List(Of meterReading)
    Public Property invoiceFile As invoiceFile
End Class

''' <summary>
''' fileContent is a String, so a file body has to be carried as text; nothing here encodes the
''' content or checks fileType against fileExtension.
''' </summary>
Public Class invoiceFile
    Public Property fileType As String
    Public Property fileExtension As String
    Public Property fileContent As String
End Class

Public Class extAttribute

End Class

''' <summary>
''' taxPercentage is an Integer but the amounts are strings, so an amount keeps exactly the text the
''' caller wrote, and nothing here checks the amounts against the item lines.
''' </summary>
Public Class TaxBreakdowns
    Public Property taxPercentage As Integer
    Public Property taxableAmount As String
    Public Property taxAmount As String
    Public Property taxableAmountPos As String
    Public Property taxAmountPos As String
    Public Property taxExemptionReason As String
End Class

''' <summary>
''' Totals are strings and are not computed from itemInfo, so the caller must keep them consistent.
''' taxPercentage is a String here but an Integer in TaxBreakdowns and ItemInfo. Each is...Pos flag
''' is False unless set.
''' </summary>
Public Class SummarizeInfo
    Public Property sumOfTotalLineAmountWithoutTax As String
    Public Property totalAmountWithoutTax As String
    Public Property totalTaxAmount As String
    Public Property totalAmountWithTax As String
    Public Property totalAmountWithTaxFrn As String
    Public Property totalAmountWithTaxInWords As String
    Public Property isTotalAmountPos As Boolean
    Public Property isTotalTaxAmountPos As Boolean
    Public Property isTotalAmtWithoutTaxPos As Boolean
    Public Property discountAmount As String
    Public Property settlementDiscountAmount As String
    Public Property isDiscountAmtPos As Boolean
    Public Property taxPercentage As String
End Class

''' <summary>
''' All four readings are strings, and amount is not derived from previousIndex, currentIndex and
''' factor here.
''' </summary>
Public Class meterReading
    Public Property previousIndex As String
    Public Property currentIndex As String
    Public Property factor As String
    Public Property amount As String
End Class

Public Class discountItemInfo

End Class

''' <summary>
''' lineNumber, selection, taxPercentage and discount are Integers that stay 0 when unset, while
''' unset string fields stay Nothing and isIncreaseItem stays False.
''' </summary>
Public Class ItemInfo
    Public Property lineNumber As Integer
    Public Property selection As Integer
    Public Property itemCode As String
    Public Property itemName As String
    Public Property unitCode As String
    Public Property unitName As String
    Public Property unitPrice As String
    Public Property quantity As String
    Public Property itemTotalAmountWithoutTax As String
    Public Property taxPercentage As Integer
    Public Property taxAmount As String
    Public Property itemNote As String
    Public Property batchNo As String
    Public Property expDate As String
    Public Property discount As Integer
    Public Property itemDiscount As String
    Public Property itemTotalAmountAfterDiscount As String
    Public Property itemTotalAmountWithTax As String
    Public Property adjustmentTaxAmount As String
    Public Property isIncreaseItem As Boolean
End Class

Public Class deliveryInfo

End Class

Public Class payments
    Public Property paymentMethodName As String
End Class
End Namespace
