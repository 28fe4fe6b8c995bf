' Trip status, tickets, trip lists, trip progress from the car and pickup.
Public Class TripProgressTests
    ''' <summary>
    ''' IMEI reported by most calls in this class; the TripTimeStatus test relies on trip 8
    ''' accepting this IMEI and rejecting 356938035643809.
    ''' </summary>
    Private Const Imei As String = "356938035643810"

    ''' <summary>
    ''' Returns the pla_id of every Planning element in document order, so the Assert.Equal calls
    ''' below check the order of the rows as well as which rows come back.
    ''' </summary>
    Private Shared Function TripIds(result As XElement) As String()
        Return result.Descendants("Planning").Select(Function(row) row.Element("pla_id").Value).ToArray()
    End Function

    <Fact>
    Public Sub TripStatusInfoAnswersFromTheTripRow()
        Dim internal = Ask("RequestGarvolioTripInternalInfo", "InternalTripID", 4)
        ' Each expected value pairs by position with the field name at the same index, so both
        ' arrays must be kept in step when a field is added.
        Assert.Equal({"0", "9010", "Dam", "Rotterdam", "V", "121.00"}, {"Resultcode", "pla_extern", "pla_ophstraat", "pla_beststad", "pla_status", "pla_totaal"}.Select(Function(f) Field(internal, f)).ToArray())
        Assert.Equal("4", Field(Ask("RequestGarvolioTripExternalInfo", "ExternalTripID", 9010), "pla_id"))
        ' An internal id with no trip row answers with the message FAILED.
        Assert.Equal("FAILED", Field(Ask("RequestGarvolioTripInternalInfo", "InternalTripID", 999999), "ResultMessage"))
        ' The trip is booked with no amounts, so the lookups below show what a trip without
        ' amounts reports.
        Ask("InsertGarvolioTrip", "Trip", Struct("GarvolioPlanning", "pla_bdr_id", 1, "pla_extern", 7401, "pla_taxis", 12, "pla_status", "W", "pla_ophstraat", "Rokin"))
        Dim booked = Ask("RequestGarvolioTripExternalInfo", "ExternalTripID", 7401)
        ' Missing amounts come back formatted as 0.00 rather than empty.
        Assert.Equal({"0", "Rokin", "0.00", "0.00"}, {"Resultcode", "pla_ophstraat", "pla_totaal", "pla_netto"}.Select(Function(f) Field(booked, f)).ToArray())
        ' Looks the new trip up again by the internal id the external lookup returned, so both
        ' lookup routes must agree on the same row.
        Assert.Equal("0.00", Field(Ask("RequestGarvolioTripInternalInfo", "InternalTripID", CInt(Field(booked, "pla_id"))), "pla_totaal"))
    End Sub

    <Fact>
    Public Sub TicketInfoJoinsCompanyCarAndDriver()
        Dim ticket = Ask("RequestGarvolioTicketInfo", "TripID", 4)
        Assert.Equal({"0", "Taxi Centrale Garvolio", "12-ABC-3", "JANSEN", "100.00"}, {"Resultcode", "bdr_bedrijfsnaam", "wag_kenteken", "chf_zoeknaam", "pla_netto"}.Select(Function(f) Field(ticket, f)).ToArray())
        Assert.Equal("4", Field(Ask("RequestGarvolioTicketInfoByExternalID", "TripID", 9010), "pla_id"))
        ' An unknown external id gives Resultcode -1 here, unlike the FAILED message from the
        ' internal trip info on an unknown id.
        Assert.Equal("-1", Field(Ask("RequestGarvolioTicketInfoByExternalID", "TripID", 999999), "Resultcode"))
        Ask("SendGarvolioPickup", "Status", 1, "CarIMEI", "356938035643809", "CarGPS", Gps("52.0895", "5.1100"), "Zone", 3)
        ' The pickup's trip id is not returned, so the newest trip with the remark Instaprit is
        ' taken as the one just booked.
        Dim pickup = Ask("RequestGarvolioTicketInfo", "TripID", CInt(Db.Scalar("select max(pla_id) from Planning where pla_opmerking = 'Instaprit'")))
        ' Zone 3 was passed, yet the zone count on the ticket is 0.
        Assert.Equal({"0", "Stationshal", "0.00", "0"}, {"Resultcode", "pla_ophstraat", "pla_totaal", "pla_zone_aantal"}.Select(Function(f) Field(pickup, f)).ToArray())
    End Sub

    <Fact>
    Public Sub TripListsSelectTheCarsTrips()
        ' With PassengerID 0 both trips 4 and 5 come back; passenger 302 narrows this to trip 5
        ' alone.
        Assert.Equal({"4", "5"}, TripIds(Ask("RequestGarvolioTrips", "TotalRecords", 10, "PassengerID", 0, "ConfirmationStatus", 0, "TripStatus", "V")))
        Assert.Equal({"5"}, TripIds(Ask("RequestGarvolioTrips", "TotalRecords", 10, "PassengerID", 302, "ConfirmationStatus", 0, "TripStatus", "V")))
        Assert.Equal({"6"}, TripIds(Ask("RequestGarvolioExpectedTrips", "TotalRecords", 10)))
        ' Only the first two ids are checked, and they come in descending order for this driver
        ' sheet.
        Assert.Equal({"5", "4"}, TripIds(Ask("RequestGarvolioTripsByDriversheet", "TotalRecords", 10, "DriverSheetID", 1)).Take(2))
        Assert.Equal({"4", "5"}, TripIds(Ask("RequestGarvolioMobileTrips", "TotalRecords", 10, "PassengerID", 0, "ConfirmationStatus", 0, "TripStatus", "V")))
        Dim sheet = Ask("RequestGarvolioMobileTripsByDriverSheet", "TotalRecords", 1, "DriverSheetID", 1)
        ' TotalRecords 1 caps the answer at a single trip even though the sheet holds more.
        Assert.Single(TripIds(sheet))
        ' The second xs:element in the returned schema must be named Planning, which is the
        ' element TripIds reads.
        Assert.Equal("Planning", sheet.Descendants(XNamespace.Get("http://www.w3.org/2001/XMLSchema") + "element").ElementAt(1).Attribute("name").Value)
        ' Credentials are passed explicitly here; with a wrong password the call yields no
        ' Planning rows instead of failing.
        Assert.Empty(TripIds(Soap.Call("RequestGarvolioTrips", "Terminal", "12", "Logincode", "4712", "Password", "wrong", "TotalRecords", 10, "PassengerID", 0, "ConfirmationStatus", 0, "TripStatus", "V")))
    End Sub

    <Fact>
    Public Sub UpdateGarvolioTripPlacesTheCarAtEachStep()
        ' Status 12 sets the trip to K, fills the start address from the GPS point and records 12
        ' as the SOAP status.
        Assert.Equal("SUCCESS", Field(Ask("UpdateGarvolioTrip", "TripID", 7, "Status", 12, "CarGPS", Gps("52.0770", "4.3160"), "CarIMEI", Imei), "ResultMessage"))
        Assert.Equal({"K", "Spui", "Den Haag", "12"}, Db.Values("select pla_status, pla_start_straat, pla_start_stad, pla_soap_status from Planning where pla_id = 7"))
        Assert.Equal("K", Db.Scalar("select lsn_actie from Ritstaten where lsn_id = 2"))
        ' Status 13 moves the trip to V and fills the end address from the new GPS point,
        ' Coolsingel in Rotterdam.
        Ask("UpdateGarvolioTrip", "TripID", 7, "Status", 13, "CarGPS", Gps("51.9230", "4.4790"), "CarIMEI", Imei)
        Assert.Equal({"V", "Coolsingel", "Rotterdam"}, Db.Values("select pla_status, pla_eind_straat, pla_eind_stad from Planning where pla_id = 7"))
        Ask("UndockGarvolioMobileTrip", "TripID", 7, "CarGPS", Gps("51.9230", "4.4790"), "CarIMEI", Imei)
        ' Undocking sets the SOAP status to -2, and the next line expects one transaction with
        ' code 113 for trip 7.
        Assert.Equal("-2", Db.Scalar("select pla_soap_status from Planning where pla_id = 7"))
        Assert.Equal("1", Db.Scalar("select count(*) from Transacties where tra_code = 113 and tra_rit = 7"))
    End Sub

    <Fact>
    Public Sub TripTimeStatusStoresTimesAmountsAndTaxibons()
        ' Trip 8 runs on car 102: another car's report leaves it as it is.
        Ask("UpdateGarvolioTripTimeStatus", "CarIMEI", "356938035643809", "CarGPS", Gps("52.3735", "4.8920"), "Trip", Struct("PTime", "pla_id", 8, "pla_status", "K", "pla_cardnumber", "PAS-X"))
        ' Status remains T and the card number stays empty.
        Assert.Equal({"T", ""}, Db.Values("select pla_status, pla_pasnummer from Planning where pla_id = 8"))
        Ask("UpdateGarvolioTripTimeStatus", "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "Trip", Struct("PTime", "pla_id", 8, "pla_status", "K", "pla_cardnumber", "PAS-1", "pla_tijdstip_actie", "2026-12-20T13:05:00", "pla_oph_latitude", "52.3735"))
        ' The action time 2026-12-20T13:05:00 is stored as pla_tijdstip_bestemmen to the minute,
        ' 2026-12-20 13:05.
        Assert.Equal({"K", "PAS-1", "12", "2026-12-20 13:05"}, Db.Values("select pla_status, pla_pasnummer, pla_soap_status, pla_tijdstip_bestemmen from Planning where pla_id = 8"))
        Ask("UpdateGarvolioTripTimeStatusV2", "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "Trip", Struct("PTripAmounts", "pla_id", 8, "pla_status", "W"))
        ' A V2 report with status W adds an InterneActies row for trip 8 with code 1.
        Assert.Equal({"8", "1"}, Db.Values("select iac_rit, iac_code from InterneActies"))
        Ask("UpdateGarvolioTripTimeStatusV2", "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "Trip", Struct("PTripAmounts", "pla_id", 8, "pla_status", "V", "pla_odometer", 1234, "pla_amount", 2350, "pla_amount_extra", 150))
        ' Amounts arrive in cents: 2350 becomes 23.50, 150 becomes 1.50, and odometer 1234 is
        ' stored as 1234.00.
        Assert.Equal({"V", "1234.00", "23.50", "1.50"}, Db.Values("select pla_status, pla_odo_stop, pla_bedrag_1, pla_bedrag_4 from Planning where pla_id = 8"))
        Dim expired = Ask("UpdateGarvolioTripTimeStatusV3", "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "Trip", Struct("PTripAmountsTaxibon", "pla_id", 8, "pla_status", "V", "pla_taxibon", "TB-OLD"))
        ' Taxibon TB-OLD is rejected with TAXIBON INVALID.
        Assert.Equal("TAXIBON INVALID", Field(expired, "ResultMessage"))
        Dim paid = Ask("UpdateGarvolioTripTimeStatusV4", "CarIMEI", Imei, "CarGPS", Gps("52.3735", "4.8920"), "Trip", Struct("PTripAmountsTaxibon", "pla_id", 8, "pla_status", "V", "pla_taxibon", "TB-100", "pla_amount", 1000), "Barcode", "BC-8")
        Assert.Equal("1", Field(paid, "ResultCode"))
        ' The accepted taxibon TB-100 ends up inactive and tied to trip 8, and the barcode BC-8 is
        ' saved on the trip.
        Assert.Equal({"BC-8", "0", "8"}, Db.Values("select pla_barcode, cou_actief, cou_rit from Planning, Coupons where pla_id = 8 and cou_referentie = 'TB-100'"))
    End Sub

    <Fact>
    Public Sub SendGarvolioPickupBooksATripWhereTheCarStands()
        Dim result = Ask("SendGarvolioPickup", "Status", 1, "CarIMEI", "356938035643809", "CarGPS", Gps("52.0895", "5.1100"), "Zone", 3)
        Assert.Equal("SUCCESS", Field(result, "ResultMessage"))
        ' Rows(0) of the descending order is the newest pickup trip.
        Dim trip = Db.Rows("select pla_id, pla_ophstraat, pla_ophstad, pla_ophpostcode, pla_lsn, pla_chauffeur from Planning where pla_opmerking = 'Instaprit' order by pla_id desc").Rows(0)
        ' pla_id is skipped because it changes from run to run; the GPS point resolves to
        ' Stationshal, Utrecht, 3511 CE.
        Assert.Equal({"Stationshal", "Utrecht", "3511 CE", "1", "201"}, trip.ItemArray.Skip(1).Select(Function(v) CStr(v)).ToArray())
        ' Ritstaten row 1 must point at the trip the pickup just created.
        Assert.Equal(CStr(trip("pla_id")), Db.Scalar("select lsn_rit from Ritstaten where lsn_id = 1"))
        ' An IMEI that matches no car is refused with NO AUTORISATION.
        Assert.Equal("NO AUTORISATION", Field(Ask("SendGarvolioPickup", "Status", 1, "CarIMEI", "000", "CarGPS", Gps("52.0895", "5.1100"), "Zone", 3), "ResultMessage"))
    End Sub
End Class
