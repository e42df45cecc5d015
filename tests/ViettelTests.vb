Public Class ViettelTests

    <Fact>
    Public Sub ErrorTableDescribesListedCodesOnly()
        Dim rows = dtError.Select("ERROR_CODE = 'TEMPLATE_NOT_FOUND'")
        Assert.Equal("Không tìm thấy mẫu hóa đơn", rows.Single()("DESCRIPTION_VI").ToString())
        Assert.Empty(dtError.Select("ERROR_CODE = 'NOT_A_CODE'"))
    End Sub

    <Fact>
    Public Sub Base64RoundTripsVietnameseText()
        Dim text = "Tổng tiền sau thuế bằng chữ"
        Assert.Equal("VOG7lW5n", Base64Encode("Tổng"))
        Assert.Equal(text, Base64Decode(Base64Encode(text)))
    End Sub

End Class
