' Customers and addresses, dossiers, company information and look-ups.
Public Class CustomerAndLookupTests

    <Fact>
    Public Sub InsertGarvolioCustomerInsertsThenUpdatesByTaxisNumber()
        ' Builds a full customer with taxis number 88. rei_rc is 1 - wheelchair, so the two flags
        ' are always opposite: 0 gives rolstoel 0 and rc 1, and 1 gives 1 and 0. Both calls send
        ' rei_id 0, so the second one is matched through taxis number 88 and answers UPDATED
        ' instead of inserting again.
        Dim customer = Function(name As String, customerId As Object, wheelchair As Integer) Struct("GarvolioCustomer", "rei_id", customerId, "rei_bdr_id", 1, "rei_taxis", 88, "rei_naam", name, "rei_voornaam", "Els", "rei_gebdatum", "1950-04-02T00:00:00", "rei_rolstoel", wheelchair, "rei_rc", 1 - wheelchair)
        Assert.Equal("INSERTED", Field(Ask("InsertGarvolioCustomer", "Customer", customer("Visser", 0, 0)), "ResultMessage"))
        Assert.Equal({"0", "1"}, Db.Values("select rei_rolstoel, rei_rc from Reizigers where rei_taxis = 88"))
        Dim id As String = Db.Scalar("select rei_id from Reizigers where rei_taxis = 88")
        Assert.Equal("UPDATED", Field(Ask("InsertGarvolioCustomer", "Customer", customer("Visser-de Wit", 0, 1)), "ResultMessage"))
        ' The birth date reads back as 1950-04-02 00:00 because Db.Values writes dates as
        ' yyyy-MM-dd HH:mm.
        Assert.Equal({"Visser-de Wit", "Els", "1950-04-02 00:00", "1", "0"}, Db.Values("select rei_naam, rei_voornaam, rei_gebdatum, rei_rolstoel, rei_rc from Reizigers where rei_taxis = 88"))
        Dim byTaxis = Ask("RequestGarvolioCustomerByTaxis", "Taxis", 88)
        Assert.Equal(id, byTaxis.Element(Ns + "Customer").Element(Ns + "rei_id").Value)
    End Sub

    <Fact>
    Public Sub CustomerAddressesAreStoredAndReadThroughTheCustomer()
        Dim address = Function(id As Integer, street As String) Struct("GarvolioCustomerAddress", "adr_id", id, "adr_rei_id", 303, "adr_straat", street, "adr_huisnummer", "7", "adr_stad", "Haarlem", "adr_land", "NL")
        Assert.Equal("INSERTED", Field(Ask("InsertGarvolioCustomerAddress", "Address", address(0, "Grote Markt")), "ResultMessage"))
        Assert.Equal("UPDATED", Field(Ask("InsertGarvolioCustomerAddress", "Address", address(402, "Zijlweg")), "ResultMessage"))
        Assert.Equal({"Zijlweg", "Grote Markt"}, Db.Rows("select adr_straat from Adressen where adr_rei_id = 303 and adr_huisnummer = '7' order by adr_straat desc").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Dim customer = Ask("RequestGarvolioCustomerByID", "ID", 303).Element(Ns + "Customer")
        Assert.Equal({"Smit", "79", "402"}, {"rei_naam", "rei_taxis", "rei_primair"}.Select(Function(f) customer.Element(Ns + f).Value).ToArray())
        ' The address answer for customer 303 is its primary address 402, now on Zijlweg.
        Dim primary = Ask("RequestGarvolioCustomerAddressInfoByCustomerID", "ID", 303).Element(Ns + "Address")
        Assert.Equal({"Zijlweg", "Haarlem"}, {primary.Element(Ns + "adr_straat").Value, primary.Element(Ns + "adr_stad").Value})
        ' A wrong password is refused before the customer is looked up.
        Assert.Equal("USER NOT FOUND", Field(Soap.Call("RequestGarvolioCustomerByID", "Terminal", "12", "Logincode", "4712", "Password", "x", "ID", 302), "ResultMessage"))
    End Sub

    <Fact>
    Public Sub DossiersAreReadAndClosedByTheirOwner()
        Dim dossier = Ask("RequestGarvolioDossierByID", "Dossier", 501)
        Assert.Equal({"501", "Schoolvervoer", "2500", "812.5", "2027-07-01T00:00:00"}, {"dos_id", "dos_omschrijving", "dos_budget", "dos_realisatie", "dos_sluitverwacht"}.Select(Function(f) Field(dossier, f)).ToArray())
        ' Dossier 502 exists but is not reachable with this login, so the answer carries dos_id 0
        ' and FAILED. Dossier 999 is refused outright with NO AUTORISATION.
        Dim foreign = Ask("RequestGarvolioDossierByID", "Dossier", 502)
        Assert.Equal({"0", "FAILED"}, {Field(foreign, "dos_id"), Field(foreign, "ResultMessage")})
        Assert.Equal("NO AUTORISATION", Field(Ask("CloseGarvolioDossier", "Dossier", 999), "ResultMessage"))
        ' The Select calls CloseGarvolioDossier once per field, so dossier 501 is closed twice.
        ' Both answers must be 1 and SUCCESS.
        Assert.Equal({"1", "SUCCESS"}, {"ResultCode", "ResultMessage"}.Select(Function(f) Field(Ask("CloseGarvolioDossier", "Dossier", 501), f)).ToArray())
        ' After closing, the planning status is 0 and the expected close date is today. Left(v,
        ' 10) keeps only the date part of values such as 2027-07-01 00:00.
        Assert.Equal({"0", Date.Today.ToString("yyyy-MM-dd")}, Db.Values("select dos_status_planning, dos_sluitverwacht from Dossiers where dos_id = 501").Select(Function(v) Left(v, 10)).ToArray())
    End Sub

    <Fact>
    Public Sub CompanyLedgerTariffAndTerminalInformation()
        Dim company = Ask("RequestGarvolioCompanyInfo")
        Assert.Equal({"Taxi Centrale Garvolio", "0201112233"}, {Field(company, "bdr_bedrijfsnaam"), Field(company, "bdr_telefoon")})
        ' Ledger numbers come back in the order 8000, 8100.
        Assert.Equal({"8000", "8100"}, Ask("RequestGarvolioLedgerInfo").Descendants(Ns + "gro_grootboek").Select(Function(e) e.Value).ToArray())
        Dim tariffs = Ask("RequestGarvolioTariffInfo").Elements(Ns + "GarvolioTariffInfo").ToArray()
        ' Each tariff is joined as description|amount|iata. The amounts show without trailing
        ' zeros: 49.5 and 12.
        Assert.Equal({"Schiphol vast|49.5|1", "Stadsrit|12|0"}, tariffs.Select(Function(t) Field(t, "bta_omschrijving") & "|" & Field(t, "bta_bedrag") & "|" & Field(t, "bta_iata")).ToArray())
        Dim terminal = Ask("RequestGarvolioTerminalInfo")
        Assert.Equal({"101", "201"}, {Field(terminal, "Wagen"), Field(terminal, "Chauffeur")})
        ' A refused list call answers one child element holding ResultMessage, which is why
        ' Elements().Single() is read first.
        Assert.Equal("USER NOT FOUND", Field(Soap.Call("RequestGarvolioLedgerInfo", "Terminal", "12", "Logincode", "4712", "Password", "x").Elements().Single(), "ResultMessage"))
    End Sub

    <Fact>
    Public Sub DutchZipCodesAreLookedUpForTerminalsAndEsvUsers()
        ' Zip 1012 JS gives Dam in Amsterdam with municipality code 363. This answer uses
        ' lower-case field names, so letters ZZ are checked through resultmessage.
        Dim zip = Ask("RequestGarvolioDutchZipInfo", "ZipCode", 1012, "ZipLetters", "JS")
        Assert.Equal({"Dam", "Amsterdam", "363", "0"}, {"str_straatnaam", "str_plaatsnaam", "str_gemeentecode", "resultcode"}.Select(Function(f) Field(zip, f)).ToArray())
        Assert.Equal("FAILED", Field(Ask("RequestGarvolioDutchZipInfo", "ZipCode", 1012, "ZipLetters", "ZZ"), "resultmessage"))
        ' The ESV variant logs in with its own code esv1 and no terminal. A terminal's code 4712
        ' with its password is refused there.
        Assert.Equal("Dam", Field(Soap.Call("RequestGarvolioESVDutchZipInfo", "Logincode", "esv1", "Password", "esvpw", "ZipCode", 1012, "ZipLetters", "JS"), "str_straatnaam"))
        Assert.Equal("USER NOT FOUND", Field(Soap.Call("RequestGarvolioESVDutchZipInfo", "Logincode", "4712", "Password", "secret", "ZipCode", 1012, "ZipLetters", "JS"), "resultmessage"))
    End Sub

    <Fact>
    Public Sub NewsAndBookingHoursComeFromTheirRows()
        ' News and booking hours are requested without any login. An unknown TOS gives FAILED.
        Assert.Equal("Kerstrooster staat online", Field(Soap.Call("RequestGarvolioNewsInfo"), "nie_bericht"))
        Assert.Equal("Nieuwe tarieven", Field(Soap.Call("RequestGarvolioNewsInfoByTOS", "TOS", "TOS-1"), "nie_bericht"))
        Assert.Equal("FAILED", Field(Soap.Call("RequestGarvolioNewsInfoByTOS", "TOS", "NONE"), "ResultMessage"))
        Dim hours = Soap.Call("RequestGarvolioHours")
        Assert.Equal({"1", "7", "30", "23", "15"}, {"con_mobile_actief", "con_mobile_start_uur", "con_mobile_start_minuten", "con_mobile_einde_uur", "con_mobile_einde_minuten"}.Select(Function(f) Field(hours, f)).ToArray())
    End Sub
End Class
