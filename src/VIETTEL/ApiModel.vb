' Plain data holders with public members and no logic, grouping seller, buyer, invoice, product,
' custom-field and token values into separate classes. Nothing here links the classes except
' Invoice, which carries a list of Product. With Newtonsoft.Json's default settings, JSON keys are
' matched to these members by name, so renaming a member changes the key it maps to.
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Namespace VIETTEL
    ''' <summary>
    ''' Every member is a String, so phone numbers, tax codes and bank accounts keep any leading
    ''' zeros or spacing exactly as given.
    ''' </summary>
    Public Class SellerInfo
        Public Property sellerCode As String
        Public Property sellerLegalName As String
        Public Property sellerTaxCode As String
        Public Property sellerAddressLine As String
        Public Property sellerPhoneNumber As String
        Public Property sellerEmail As String
        Public Property sellerBankName As String
        Public Property sellerFaxNumber As String
        Public Property sellerWebsite As String
        Public Property sellerBankAccount As String
    End Class

    Public Class BuyerInfo
        Public Property buyerName As String
        Public Property buyerLegalName As String
        Public Property buyerTaxCode As String
        Public Property buyerAddressLine As String
        Public Property buyerPostalCode As String
        Public Property buyerDistrictName As String
        Public Property buyerCityName As String
        Public Property buyerCountryCode As String
        Public Property buyerPhoneNumber As String
        Public Property buyerFaxNumber As String
        Public Property buyerEmail As String
        Public Property buyerBankName As String
        Public Property buyerBankAccount As String
        Public Property buyerIdNo As String
        Public Property buyerIdType As String
        Public Property buyerCode As String
        Public Property buyerBirthDay As String
    End Class

    ''' <summary>
    ''' Both regions belong to one class, so a single object carries create and search members
    ''' together, and whichever set is not filled stays Nothing.
    ''' </summary>
    Public Class generalInvoiceInfo
#Region "invoiceCreate"
        Public Property invoiceType As String
        Public Property templateCode As String
        Public Property invoiceSeries As String
        Public Property currencyCode As String
        Public Property invoiceIssuedDate As String
        Public Property adjustmentType As String
        ''' <summary>
        ''' As Booleans, paymentStatus and cusGetInvoiceRight default to False rather than Nothing,
        ''' so an unset value is still written out as False.
        ''' </summary>
        Public Property paymentStatus As Boolean
        Public Property paymentType As String
        Public Property paymentTypeName As String
        Public Property cusGetInvoiceRight As Boolean
        Public Property userName As String
#End Region

#Region "invoiceSearch"
        Public Property transactionUuid As String
        Public Property buyerIdType As String
        Public Property buyerIdNo As String
#End Region
    End Class

    Public Class Invoice
        Public Property CusCode As String
        Public Property CusName As String
        Public Property Buyer As String
        Public Property CusAddress As String
        Public Property CusPhone As String
        Public Property CusTaxCode As String
        Public Property PaymentMethod As String
        Public Property KindOfService As String
        ''' <summary>
        ''' The list is Nothing until assigned, so code adding products must create it first.
        ''' </summary>
        Public Property Products As List(Of Product)
        Public Property Total As String
        Public Property DiscountAmount As String
        Public Property VATRate As String
        Public Property VATAmount As String
        ''' <summary>
        ''' Amount alone is an Integer and defaults to 0; the other money fields are strings whose
        ''' formatting is left to whoever fills them.
        ''' </summary>
        Public Property Amount As Integer
        Public Property AmountInWords As String
        Public Property Extra As String
        Public Property ArisingDate As String
        Public Property PaymentStatus As String
    End Class

    Public Class Product
        Public Property ProdName As String
        Public Property ProdUnit As String
        Public Property ProdQuantity As String
        Public Property ProdPrice As String
        ''' <summary>
        ''' Unlike Invoice.Amount, this Amount is a String.
        ''' </summary>
        Public Property Amount As String
    End Class

    ''' <summary>
    ''' invoiceCustomFieldId defaults to 0 and both flags default to False when unset.
    ''' </summary>
    Public Class metadata
        Public Property invoiceCustomFieldId As Integer
        Public Property keyTag As String
        Public Property valueType As String
        Public Property stringValue As String
        Public Property keyLabel As String
        Public Property isRequired As Boolean
        Public Property isSeller As Boolean
    End Class

    ''' <summary>
    ''' These are public fields rather than properties, which Newtonsoft.Json also reads and writes
    ''' by default. Their underscored names match the keys as written, and expires_in and iat are
    ''' strings, so numeric JSON values arrive as text.
    ''' </summary>
    Public Class responseGetAccessToken
        Public access_token As String
        Public token_type As String
        Public refresh_token As String
        Public expires_in As String
        Public scope As String
        Public iat As String
        Public invoice_cluster As String
        Public type As String
        Public jti As String
    End Class

End Namespace
