' The tests share one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ServiceTests
    <Fact>
    Public Sub CheckGarvolioSoapAnswersItsVersion()
        ' With no arguments, CheckGarvolioSoap answers code 0 and the version text 2.1.106.
        Dim result = Soap.Call("CheckGarvolioSoap")
        Assert.Equal("0", Field(result, "ResultCode"))
        Assert.Equal("2.1.106", Field(result, "ResultMessage"))
    End Sub

    <Fact>
    Public Sub CheckGarvolioPathRefusesAWrongPincode()
        ' A wrong pincode gives plain text. The right one gives a connection string naming the
        ' garvolio catalog but without its password.
        Assert.Equal("Wrong pincode", Soap.Call("CheckGarvolioPath", "Pincode", "0000").Value)
        Dim location As String = Soap.Call("CheckGarvolioPath", "Pincode", "<PINCODE>").Value
        Assert.Contains("Initial Catalog=garvolio", location)
        Assert.DoesNotContain("Password", location)
    End Sub
End Class
