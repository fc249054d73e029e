Public Class BFM00305Tests

    <Fact>
    Public Sub CekEnabledAddEditTellsWhetherTheFacilityHasItsRule()
        Dim lcProperty = NewKey("P")
        Rule(lcProperty, "POOL", "R1", "No diving")
        Dim loCls As New BFM00305CLS()

        Assert.True(loCls.cekEnabledAddEdit(New BFM00305DTO With {.CPROPERTY_ID = lcProperty, .CFACILITY_CODE = "POOL"}))
        Assert.False(loCls.cekEnabledAddEdit(New BFM00305DTO With {.CPROPERTY_ID = lcProperty, .CFACILITY_CODE = "GYM"}))
    End Sub

End Class
