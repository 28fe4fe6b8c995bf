''' <summary>
''' Checks CheckGarvolioCredentials with explicit logins through Soap.Call instead of Ask's fixed
''' one. Terminal 12 with code 4712 is accepted with the right password, and a wrong password gives
''' ResultCode -1 and USER NOT FOUND. For auto-connect, terminal 801 with driver code 5001 and
''' password pin is accepted. An unknown driver code, an unknown terminal or an empty code each get
''' USER NOT FOUND, the empty one also with ResultCode -1.
''' </summary>
Public Class CredentialsTests
    <Fact>
    Public Sub CheckGarvolioCredentialsAcceptsAnActiveTerminalAndRefusesAWrongPassword()
        ' 4712 is no driver's taxis number, so auto-connect cannot push it either.
        Assert.Equal("SUCCESS", Field(Soap.Call("CheckGarvolioCredentials", "Terminal", "12", "Logincode", "4712", "Password", "secret"), "ResultMessage"))
        Dim refused = Soap.Call("CheckGarvolioCredentials", "Terminal", "12", "Logincode", "4712", "Password", "wrong")
        Assert.Equal("-1", Field(refused, "ResultCode"))
        Assert.Equal("USER NOT FOUND", Field(refused, "ResultMessage"))
    End Sub

    <Fact>
    Public Sub AutoConnectPushesAnExistingDriverToAnExistingCar()
        ' Constanten.con_iphone_chf = 1: terminal 801 is car 801's taxis number, 5001 the driver's.
        Assert.Equal("SUCCESS", Field(Soap.Call("CheckGarvolioCredentials", "Terminal", "801", "Logincode", "5001", "Password", "pin"), "ResultMessage"))
        Assert.Equal("USER NOT FOUND", Field(Soap.Call("CheckGarvolioCredentials", "Terminal", "801", "Logincode", "5999", "Password", "pin"), "ResultMessage"))
        Assert.Equal("USER NOT FOUND", Field(Soap.Call("CheckGarvolioCredentials", "Terminal", "999", "Logincode", "5001", "Password", "pin"), "ResultMessage"))
        Dim empty = Soap.Call("CheckGarvolioCredentials", "Terminal", "801", "Logincode", "", "Password", "pin")
        Assert.Equal({"-1", "USER NOT FOUND"}, {Field(empty, "ResultCode"), Field(empty, "ResultMessage")})
    End Sub
End Class
