' Job 8: dispensing, get-medicine and re-dispensing.
Public Class DispensingTests

    <Fact>
    Public Sub BackslashDoubledOnlyForMySQL()
        Assert.EndsWith("WHERE consult_id = 'a\\b''c'", NewSQL(1).GetDispList("a\b'c"))
        Assert.EndsWith("WHERE consult_id = 'a\b''c'", NewSQL(0).GetDispList("a\b'c"))
    End Sub

End Class
