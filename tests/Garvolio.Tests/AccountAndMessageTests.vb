' Licence answer, accounts, ESV, chat, vouchers, payments, devices and messages.
Public Class AccountAndMessageTests
    Private Const Imei As String = "356938035643809"

    ''' <summary>
    ''' Puts the ESV login in front of the given pairs. For example, Esv("X", "A", 1) calls
    ''' Soap.Call("X", "Logincode", "esv1", "Password", "esvpw", "A", 1).
    ''' </summary>
    Private Shared Function Esv(method As String, ParamArray args() As Object) As XElement
        Return Soap.Call(method, New Object() {"Logincode", "esv1", "Password", "esvpw"}.Concat(args).ToArray())
    End Function

    <Fact>
    Public Sub CheckGarvolioLicenseAnswersAsItsCodeGivesIt()
        Dim answer = Ask("CheckGarvolioLicense", "License", Struct("GarvolioLicense", "Installcode", "INST-1", "Package", 3, "EmailAddress", "a@b.example"))
        Assert.Equal({"INST-1", "3", "a@b.example", "<SERIAL_KEY>", "1", "1", "false", "0", "SUCCESS"}, {"Installcode", "Package", "EmailAddress", "SerialKey", "Sessions", "Users", "Blocked", "Resultcode", "ResultMessage"}.Select(Function(f) Field(answer, f)).ToArray())
        ' xUnit's third argument here is a precision in decimal places, so the licence must span
        ' 30 days to three decimals, not 30 give or take 3.
        Assert.Equal(30, (Date.Parse(Field(answer, "EndDate")) - Date.Parse(Field(answer, "StartDate"))).TotalDays, 3)
    End Sub

    <Fact>
    Public Sub SoapUserActivityIsKeptOneRowPerDeviceAndLogin()
        Assert.Equal("SUCCESS", Field(Ask("UpdateGarvolioSoapUserByAction", "IMEI", "IMEI-77", "ActieCode", 1, "Versie", "3.1", "Odometer", 100), "ResultMessage"))
        ' This second report for the same device and login must update the first row: the count
        ' stays 1 while the action and version become 2 and 3.2.
        Ask("UpdateGarvolioSoapUserByAction", "IMEI", "IMEI-77", "ActieCode", 2, "Versie", "3.2", "Odometer", 200)
        Assert.Equal({"1", "2", "3.2"}, Db.Values("select count(*), max(soa_actie), max(soa_versie) from SoapActiviteit where soa_installatiecode = 'IMEI-77' and soa_module = 1 and soa_gebruiker = '4712'"))
        ' Explicit terminal, login and a wrong password are passed here, so the answer must be
        ' USER NOT FOUND rather than SUCCESS.
        Assert.Equal("USER NOT FOUND", Field(Soap.Call("UpdateGarvolioSoapUserByAction", "Terminal", "12", "Logincode", "4712", "Password", "x", "IMEI", "I", "ActieCode", 1, "Versie", "", "Odometer", 0), "ResultMessage"))
    End Sub

    <Fact>
    Public Sub EsvUsersSendMessagesAndSeeTheirTripsAndRelations()
        Assert.Equal("SUCCESS", Field(Esv("InsertGarvolioESVMessage", "Remark", "Lift kapot", "Content", "Graag extra hulp", "MesType", 2, "Latitude", 52.1, "Longitude", 5.1), "ResultMessage"))
        Dim messages = Esv("RequestGarvolioESVInformation", "Pushcode", "")
        Assert.Equal({"2", "Lift kapot", "Graag extra hulp"}, {"MessageType", "Description", "Content"}.Select(Function(f) Field(messages.Descendants(Ns + "GarvolioESVMessage").First(), f)).ToArray())
        Dim trips = Esv("RequestGarvolioESVTrips", "Pushcode", "", "StartDate", "2026-12-20T00:00:00", "EndDate", "2026-12-21T00:00:00").Descendants(Ns + "GarvolioESVTrip").ToArray()
        ' The pickup address keeps its trailing space ("Spui ") while only the city is trimmed, so
        ' this pins the stored padding as returned.
        Assert.Equal({"5|Verwerkt|Spui |Den Haag"}, trips.Select(Function(t) Field(t, "Ritnummer") & "|" & Field(t, "Status") & "|" & Field(t, "Ophaaladres") & "|" & Field(t, "Ophaalstad").Trim()).ToArray())
        ' Books two trips for relation 302 on one day, in time order, to check how the ESV trip
        ' list orders them.
        For Each moment In {"2031-03-04T09:15:00", "2031-03-04T17:40:00"}
            Ask("InsertGarvolioTripFromSoaplink", "pla_naam_reiziger", "Kees de Boer", "pla_opmerking", "", "pla_telefoon", "", "pla_tekst", "", "pla_datum_tijd", moment,
                "pla_lopers", 0, "pla_rollers", 0, "pla_rolstoel", 0, "pla_soortwagen", "", "pla_soortvervoer", "", "pla_rc", 0, "pla_reiziger", 302)
        Next
        Dim booked = Esv("RequestGarvolioESVTrips", "Pushcode", "", "StartDate", "2031-03-04T00:00:00", "EndDate", "2031-03-05T00:00:00").Descendants(Ns + "GarvolioESVTrip")
        ' The later trip comes first, so the list is newest first, not in booking order.
        Assert.Equal({"2031-03-04T17:40:00", "2031-03-04T09:15:00"}, booked.Select(Function(t) Field(t, "TK")).ToArray())
        ' The BSN alone finds relation 302 despite an unrelated birth date and an empty zip. The
        ' call below finds 302 by birth date and zip with an empty BSN.
        Dim byBsn = Esv("RequestGarvolioESVRelations", "BirthDate", "2000-01-01T00:00:00", "Zip", "", "BSN", "123456782")
        Dim byBirth = Esv("RequestGarvolioESVRelations", "BirthDate", "1950-04-02T00:00:00", "Zip", "1012LG", "BSN", "")
        Assert.Equal({"302", "302"}, {byBsn, byBirth}.Select(Function(r) Field(r.Descendants(Ns + "GarvolioESVRelation").First(), "Sleutel")).ToArray())
        Assert.Equal("USER NOT FOUND", Field(Soap.Call("RequestGarvolioESVInformation", "Pushcode", "", "Logincode", "esv1", "Password", "x"), "ResultMessage"))
    End Sub

    <Fact>
    Public Sub ChatMessagesAreReadForTheCarAndMarkedDone()
        ' The chat box answers the last open message of the terminal's car.
        Dim box = Ask("RequestGarvolioChatbox", "TotalRecords", 10)
        Assert.Equal({"Rit 5 vervalt", "SUCCESS"}, {Field(box, "bbo_pakket"), Field(box, "ResultMessage")})
        ' Marks the message taken from the chat box as done, passing its bbo_id back unchanged.
        Assert.Equal("SUCCESS", Field(Ask("UpdateGarvolioChatMessage", "Status", 1, "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "MessageID", Field(box, "bbo_id")), "ResultMessage"))
        Assert.Equal("1", Db.Scalar("select bbo_verwerkt from BerichtenBox where bbo_id = @id", "@id", CInt(Field(box, "bbo_id"))))
        ' Marking a chat message done must also leave a status row 96 with remark Chatbericht.
        Assert.Equal("96", Db.Scalar("select mel_status from StatusMeldingen where mel_opmerking = 'Chatbericht'"))
        ' Once the first message is done, the chat box moves on to the next open one for the same
        ' car.
        Assert.Equal("Graag naar Schiphol", Field(Ask("RequestGarvolioChatbox", "TotalRecords", 10), "bbo_pakket"))
    End Sub

    <Fact>
    Public Sub TaxibonsAreCheckedAndUsedOnce()
        Assert.Equal("SUCCESS", Field(Ask("CheckGarvolioTaxibon", "Taxibon", "TB-200"), "ResultMessage"))
        ' TB-OLD is refused, while TB-200 is accepted until it is used.
        Assert.Equal("TAXIBON INVALID", Field(Ask("CheckGarvolioTaxibon", "Taxibon", "TB-OLD"), "ResultMessage"))
        Assert.Equal("1", Field(Ask("UpdateGarvolioTaxibon", "Status", 0, "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "Trip", 5, "Taxibon", "TB-200"), "ResultCode"))
        Assert.Equal({"0", "5"}, Db.Values("select cou_actief, cou_rit from Coupons where cou_referentie = 'TB-200'"))
        Assert.Equal("TAXIBON INVALID", Field(Ask("CheckGarvolioTaxibon", "Taxibon", "TB-200"), "ResultMessage"))
    End Sub

    <Fact>
    Public Sub TaxameterTransactionAndFuelStopAreRecorded()
        Assert.Equal("SUCCESS", Field(Ask("SendGarvolioTaxameterStatus", "Status", 1, "CarIMEI", "TAXAMETER-1", "CarGPS", Gps("52.3735", "4.8920"), "TripID", 5, "Taxameter", Struct("GarvolioTaxameter")), "ResultMessage"))
        ' A taxameter status from an unknown device is still kept, as activity 104 under that
        ' device's IMEI.
        Assert.Equal("104", Db.Scalar("select soa_actie from SoapActiviteit where soa_installatiecode = 'TAXAMETER-1'"))
        Assert.Equal("SUCCESS", Field(Ask("SendGarvolioTransactionStatus", "Status", 61, "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "TripID", 5, "Remark", "PIN 23,50"), "ResultMessage"))
        Assert.Equal({"101", "5"}, Db.Values("select tra_wagen, tra_rit from Transacties where tra_code = 61 and tra_opmerking = 'PIN 23,50'"))
        Assert.Equal("NO AUTORISATION", Field(Ask("SendGarvolioTransactionStatus", "Status", 61, "CarIMEI", "000", "CarGPS", Gps("52.3735", "4.8920"), "TripID", 5, "Remark", ""), "ResultMessage"))
        ' Two fuel stops, 1200 then 1650: the second row's previous odometer must come from the
        ' first.
        Ask("InsertGarvolioFuelStop", "CarIMEI", Imei, "Fuel", Struct("GarvolioFuel", "Odometer", 1200, "Amount", 65.4, "Quantity", 40), "CarGPS", Gps("52.3735", "4.8920"))
        Ask("InsertGarvolioFuelStop", "CarIMEI", Imei, "Fuel", Struct("GarvolioFuel", "Odometer", 1650, "Amount", 70, "Quantity", 42), "CarGPS", Gps("52.3735", "4.8920"))
        ' The newest row comes first: 42 litres, 70.00, current 1650.00 and previous 1200.00, so
        ' the previous reading is carried over between stops.
        Assert.Equal({"42", "70.00", "1650.00", "1200.00"}, Db.Values("select bra_liters, bra_bedrag, bra_odometer_huidig, bra_odometer_vorig from Brandstof where bra_wag_id = 101 order by bra_odometer_huidig desc"))
    End Sub

    <Fact>
    Public Sub DevicesRegisterAndKeepTheirTokens()
        Assert.Equal("SUCCESS", Field(Ask("SendGarvolioDeviceRegistration", "GSM", "0612345678", "IMEI", "DEV-1"), "ResultMessage"))
        ' Registration stores action 103 with the phone number in the version column.
        Assert.Equal({"103", "0612345678"}, Db.Values("select soa_actie, soa_versie from SoapActiviteit where soa_installatiecode = 'DEV-1'"))
        Assert.Equal("SUCCESS", Field(Ask("UpdateGarvolioToken", "DeviceToken", "tok-abc", "DeviceID", "device-9"), "ResultMessage"))
        Assert.Equal({"tok-abc", "device-9"}, Db.Values("select ter_token, ter_apparaatcode from Terminals where ter_code = '12'"))
        Soap.Call("UpdateGarvolioPush", "Token", "push-1")
        ' The same push token is sent twice and must give one Tokens row, not two.
        Soap.Call("UpdateGarvolioPush", "Token", "push-1")
        Assert.Equal("1", Db.Scalar("select count(*) from Tokens where tok_token = 'push-1'"))
        Assert.Equal("USER NOT FOUND", Field(Soap.Call("SendGarvolioDeviceRegistration", "Terminal", "12", "Logincode", "4712", "Password", "x", "GSM", "", "IMEI", ""), "ResultMessage"))
    End Sub

    <Fact>
    Public Sub SmsAndSkypeCallsFollowTheirRules()
        Assert.Equal("NO AUTORISATION", Field(Ask("SendGarvolioSMS", "SMS", Struct("GarvolioSMS")), "ResultMessage"))
        Assert.Equal("1", Field(Ask("SendGarvolioSkypeStatus", "Status", 0, "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "TripID", 5, "PhoneNumber", "0201234567", "Remark", ""), "ResultCode"))
        Assert.Equal({"0201234567", "0", "5"}, Db.Values("select SkypeNumber, SkypeResultByte, SkypeRitnummer from Skype"))
        ' Status 4 must write transaction codes 100 and 101, one holding the phone number and the
        ' other the not-answered text.
        Ask("SendGarvolioSkypeStatus", "Status", 4, "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "TripID", 5, "PhoneNumber", "0201234567", "Remark", "")
        Assert.Equal({"0201234567", "Telefoon werd niet opgenomen"}, Db.Rows("select tra_opmerking from Transacties where tra_code in (100, 101) order by tra_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub StationsAndSubcentralAccountsAreRegistered()
        Dim station = Function(action As Integer) Field(Soap.Call("UpdateGarvolioStation", "Installatiecode", "PC-1", "Gebruiker", "anna", "Computer", "KANTOOR", "Pakketcode", 7, "Actie", action, "Versie", "9.1", "Licentie", "2027-01-31T00:00:00"), "ResultMessage")
        ' Action 1 on a new installation answers INSERTED and action 2 answers UPDATED on the same
        ' row, as the count of 1 below confirms.
        Assert.Equal({"INSERTED", "UPDATED"}, {station(1), station(2)})
        Assert.Equal({"1", "2", "2027-01-31 00:00"}, Db.Values("select count(*), max(soa_actie), max(soa_licentie) from SoapActiviteit where soa_installatiecode = 'PC-1' and soa_module = 7"))
        Dim account = Function() Soap.Call("RequestGarvolioSubcentralAccount", "Creator", "web", "Company", "Taxi Zaandam", "Email", "info@tz.example", "Phone", "075123", "TOSID", "TOS-77")
        ' Each account() call is a separate request with the same TOSID. Take(1) drops the
        ' Password field, so this checks only ResultCode 0 and an empty Login before activation.
        Assert.Equal({"0", ""}, {Field(account(), "ResultCode"), Field(account(), "Password")}.Take(1).Concat({Field(account(), "Login")}).ToArray())
        Dim password As String = Db.Scalar("select sub_paswoord from Subcentrales where sub_tosid = 'TOS-77'")
        Assert.False(String.IsNullOrEmpty(password))
        ' Activation is done straight in the database, and the request after it must then answer
        ' code 1 with the new login, the stored password and the TOSID.
        Db.Rows("update Subcentrales set sub_actief = 1, sub_identificatie = 'SUB-77' where sub_tosid = 'TOS-77'")
        Assert.Equal({"1", "SUB-77", password, "TOS-77"}, {"ResultCode", "Login", "Password", "TOSID"}.Select(Function(f) Field(account(), f)).ToArray())
    End Sub
End Class
