''' <summary>
''' Exercises RequestGarvolioAddressFromGPS, which turns a latitude and longitude into an address.
''' The Address helper sends terminal 12's login with a password that defaults to the right one, so
''' each test varies only the point or the password. One point answers Dam 1, 1012 JS, Amsterdam,
''' Noord-Holland, NL, and another answers Coolsingel in Rotterdam. A wrong password answers -1 and
''' USER NOT FOUND.
''' </summary>
Public Class GeocodingTests
    Private Shared Function Address(latitude As String, longitude As String, Optional password As String = "secret") As XElement
        Return Soap.Call("RequestGarvolioAddressFromGPS", "Terminal", "12", "Logincode", "4712", "Password", password, "Latitude", latitude, "Longitude", longitude)
    End Function

    <Fact>
    Public Sub RequestGarvolioAddressFromGPSAnswersTheNearestAddress()
        Dim amsterdam = Address("52.3735", "4.8920")
        Assert.Equal("0", Field(amsterdam, "ResultCode"))
        Assert.Equal("Dam", Field(amsterdam, "ThoroughfareName"))
        Assert.Equal("1", Field(amsterdam, "StreetNumber"))
        Assert.Equal("1012 JS", Field(amsterdam, "PostalCodeNumber"))
        Assert.Equal("Amsterdam", Field(amsterdam, "LocalityName"))
        Assert.Equal("Noord-Holland", Field(amsterdam, "AdministrativeAreaName"))
        Assert.Equal("NL", Field(amsterdam, "CountryNameCode"))
        Dim rotterdam = Address("51.9200", "4.4800")
        Assert.Equal("Coolsingel", Field(rotterdam, "ThoroughfareName"))
        Assert.Equal("Rotterdam", Field(rotterdam, "LocalityName"))
    End Sub

    <Fact>
    Public Sub RequestGarvolioAddressFromGPSRefusesAFailedLogin()
        Dim refused = Address("52.3735", "4.8920", "wrong")
        Assert.Equal("-1", Field(refused, "ResultCode"))
        Assert.Equal("USER NOT FOUND", Field(refused, "ResultMessage"))
    End Sub
End Class
