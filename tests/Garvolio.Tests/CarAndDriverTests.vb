' Car status, driver status, GPS and zones, car information, centrales, drivers.
Public Class CarAndDriverTests

    Private Shared Function DriverStatus(status As String) As String
        Return Field(Ask("UpdateGarvolioDriverStatusV2", "CarIMEI", "356938035643811", "CarGPS", Gps("52.3735", "4.8920"), "DriverStatus", status, "DriverID", 6001, "Odometer", 5100), "ResultMessage")
    End Function

    ''' <summary>
    ''' Collects the text of every descendant with the given name, in document order, so a list
    ''' answer can be compared as one array. No matches give an empty array rather than an error.
    ''' </summary>
    Private Shared Function Names(result As XElement, element As XName) As String()
        Return result.Descendants(element).Select(Function(e) e.Value).ToArray()
    End Function

    <Fact>
    Public Sub CarAndActionStatusAreRecordedForTheCar()
        ' Car status 1 for trip 5 is sent for IMEI ...809. The two status rows expected next, 1
        ' and 1000, are stored under car 101, so the service records a second status beside the
        ' one sent and stores the position with status code ATU.
        Assert.Equal("SUCCESS", Field(Ask("SendGarvolioCarStatus", "Status", 1, "CarIMEI", "356938035643809", "CarGPS", Gps("52.3735", "4.8920"), "TripID", 5), "ResultMessage"))
        Assert.Equal({"1", "1000"}, Db.Rows("select mel_status from StatusMeldingen where mel_wagen = 101 and mel_ritnummer = 5 order by mel_status").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal("ATU", Db.Scalar("select gps_statuscode from GPS where gps_imei = '356938035643809' and gps_versie = 'PI-01'"))
        ' The Remark travels into tra_opmerking of a transaction with the same code, 77, for car
        ' 101, as the next assertion reads back.
        Assert.Equal("SUCCESS", Field(Ask("SendGarvolioActionStatus", "Status", 77, "CarIMEI", "356938035643809", "CarGPS", Gps("52.3735", "4.8920"), "TripID", 5, "Remark", "Klant niet aanwezig"), "ResultMessage"))
        Assert.Equal("Klant niet aanwezig", Db.Scalar("select tra_opmerking from Transacties where tra_code = 77 and tra_wagen = 101"))
        ' An IMEI that matches no car is refused with NO AUTORISATION before anything is stored.
        Assert.Equal("NO AUTORISATION", Field(Ask("SendGarvolioActionStatus", "Status", 77, "CarIMEI", "000", "CarGPS", Gps("52.3735", "4.8920"), "TripID", 5, "Remark", ""), "ResultMessage"))
    End Sub

    <Fact>
    Public Sub DriverStatusStartsPausesAndEndsADuty()
        Assert.Equal({"SUCCESS", "SUCCESS", "PENDING PAUSE", "SUCCESS", "SUCCESS", "NO PENDING SERVICE"}, {"OD1", "PAU", "PAU", "PST", "SD1", "SD1"}.Select(AddressOf DriverStatus).ToArray())
        ' The sheet row for car 103 after the sequence has status 1 and action E. Both odometer
        ' readings are 5100.00 because every call sent 5100. The pause flag is 1 and the
        ' description starts with SOA-.
        Dim sheet = Db.Values("select lsn_status, lsn_actie, lsn_kilometerstand_aanvang, lsn_kilometerstand_einde, lsn_pauze, lsn_omschrijving from Ritstaten where lsn_wag_id = 103")
        Assert.Equal({"1", "E", "5100.00", "5100.00", "1"}, sheet.Take(5))
        Assert.StartsWith("SOA-", sheet(5))
        Assert.Equal("1", Db.Scalar("select count(*) from Pauzes where pau_einde is not null"))
        Assert.Equal({"40", "41", "42", "44"}, Db.Rows("select tra_code from Transacties where tra_wagen = 103 order by tra_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal("6", Db.Scalar("select count(*) from GPS where gps_imei = '356938035643811'"))
        ' The older method is used here with IMEI ...810 and driver 5001. It answers PENDING
        ' SERVICE because the seeded data already has a service open for that car.
        Dim busy = Ask("UpdateGarvolioDriverStatus", "CarIMEI", "356938035643810", "CarGPS", Gps("52.3735", "4.8920"), "DriverStatus", "OD1", "DriverID", 5001)
        Assert.Equal("PENDING SERVICE", Field(busy, "ResultMessage"))
        ' The IMEI and the driver are checked separately: an unknown IMEI gives INVALID IMEI, and
        ' a known car with driver 9999 gives DRIVER NOT FOUND.
        Assert.Equal("INVALID IMEI", Field(Ask("UpdateGarvolioDriverStatus", "CarIMEI", "000", "CarGPS", Gps("52.3735", "4.8920"), "DriverStatus", "OD1", "DriverID", 5001), "ResultMessage"))
        Assert.Equal("DRIVER NOT FOUND", Field(Ask("UpdateGarvolioDriverStatus", "CarIMEI", "356938035643809", "CarGPS", Gps("52.3735", "4.8920"), "DriverStatus", "OD1", "DriverID", 9999), "ResultMessage"))
    End Sub

    <Fact>
    Public Sub UpdateGarvolioPendingRouteTakesTheCarsFirstOpenRoute()
        Db.Rows("update Planning set pla_route = 7, pla_status = 'T' where pla_id = 5")
        Assert.Equal("1", Field(Ask("UpdateGarvolioPendingRoute"), "ResultCode"))
        Assert.Equal("7", Db.Scalar("select lsn_route from Ritstaten where lsn_id = 1"))
        Db.Rows("update Planning set pla_route = 1, pla_status = 'V' where pla_id = 5")
    End Sub

    <Fact>
    Public Sub GpsAndZonesPlaceTheCars()
        ' A free car's position is stored with eight decimals, so 52.3100 reads back as
        ' 52.31000000.
        Assert.Equal("SUCCESS", Field(Ask("UpdateGarvolioCarGPS", "CarIMEI", "356938035643809", "CarGPS", Gps("52.3100", "4.7700"), "CarStatus", "VRIJ", "TripID", 0), "ResultMessage"))
        Assert.Equal("52.31000000", Db.Scalar("select gps_latitude from GPS where gps_statuscode = 'VRIJ'"))
        ' The first car enters zone 5. The second car's V2 call to the same zone answers Position
        ' 2, its place behind the first.
        Assert.Equal("1", Field(Ask("UpdateGarvolioCarZone", "Status", 21, "CarIMEI", "356938035643809", "CarGPS", Gps("52.3100", "4.7700"), "Zone", 5), "ResultCode"))
        Dim second = Ask("UpdateGarvolioCarZoneV2", "Status", 21, "CarIMEI", "356938035643810", "CarGPS", Gps("52.3100", "4.7700"), "Zone", 5)
        Assert.Equal({"2", "1"}, {Field(second, "Position"), Field(second, "ResultCode")})
        Assert.Equal({"5", "5"}, Db.Rows("select lsn_taxizone from Ritstaten where lsn_status = 0 order by lsn_id").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Dim zones = Ask("RequestGarvolioZoneInformation")
        Assert.Equal({"5"}, Names(zones, Ns + "Zone"))
        Assert.Equal({"2"}, Names(zones, Ns + "Counter"))
    End Sub

    <Fact>
    Public Sub CarInformationComesFromTheCarsAndTheirSheets()
        ' Taxis number 801 and driver code 5001 lead to sheet 2, driver 202 and car 102, with an
        ' end odometer of 5230.
        Dim sheet = Ask("RequestGarvolioCarSheetInfo", "TransferCar", "801", "DriverID", 5001)
        Assert.Equal({"2", "202", "102", "5230"}, {Field(sheet, "lsn_id"), Field(sheet, "lsn_chf_id"), Field(sheet, "lsn_wag_id"), Field(sheet, "lsn_kilometerstand_einde")})
        Assert.Equal({"Taxi", "Rolstoelbus"}, Names(Ask("RequestGarvolioCarTypesInfo"), Ns + "wso_omschrijving"))
        Dim locations = Ask("RequestGarvolioCarLocations", "TotalRecords", 10)
        Assert.Equal({"12", "801"}, Names(locations, Ns + "Wagen"))
        Assert.Contains("Piet", Names(locations, Ns + "Chauffeur")(0))
        Assert.Equal({"12"}, Names(Ask("RequestGarvolioCarLocations", "TotalRecords", 1), Ns + "Wagen"))
        ' Car taxis numbers come back joined by commas without spaces. Of these, only 803 is
        ' reported as not active.
        Assert.Equal("12,801,803", Field(Ask("RequestGarvolioCarsByTaxisNumber"), "CommaSeparatedCars"))
        Assert.Equal("803", Field(Ask("RequestGarvolioNotActiveCars"), "CommaSeparatedCars"))
    End Sub

    <Fact>
    Public Sub CentralesAreFoundByPlaceCityAndSoapLink()
        ' These answers are matched with a name outside the service namespace, so tax_bedrijfsnaam
        ' arrives without it. The city search finds Utrecht from the partial text Utr.
        Assert.Equal({"Taxi Amsterdam"}, Names(Ask("RequestGarvolioCentrales", "CarGPS", Gps("52.3735", "4.8920")), "tax_bedrijfsnaam"))
        Assert.Equal({"Taxi Utrecht"}, Names(Ask("RequestGarvolioCentralesByCity", "City", "Utr"), "tax_bedrijfsnaam"))
        Assert.Equal({"Taxi Utrecht"}, Names(Ask("RequestGarvolioSoapLinkCentrales"), "tax_bedrijfsnaam"))
    End Sub

    <Fact>
    Public Sub DriverInformationIsLookedUpByTaxisNumber()
        ' Taxis number 4711 finds driver 201, Piet Jansen, with Resultcode 0. This answer spells
        ' Resultcode with a lower c, and Field matches names exactly. An unknown number gives -1.
        Dim driver = Ask("RequestGarvolioDriverInfo", "DriverID", 4711)
        Assert.Equal({"201", "Piet", "Jansen", "0"}, {Field(driver, "chf_id"), Field(driver, "chf_voornaam"), Field(driver, "chf_naam"), Field(driver, "Resultcode")})
        Assert.Equal("-1", Field(Ask("RequestGarvolioDriverInfo", "DriverID", 9999), "Resultcode"))
        ' wag_lopers for car 101 is cleared only for this lookup and set back to 4 before the
        ' assertions run. A failing assertion therefore still leaves the seeded value in place.
        Db.Rows("update Wagens set wag_lopers = null where wag_id = 101")
        Dim sheet = Ask("RequestGarvolioDriverSheetInfo", "IMEI", "356938035643809", "DriverID", 4711)
        Db.Rows("update Wagens set wag_lopers = 4 where wag_id = 101")
        Assert.Equal({"1", "201"}, {Field(sheet, "lsn_id"), Field(sheet, "lsn_chf_id")})
        ' The plural sheet lookup for the same IMEI and driver returns the one sheet, 1.
        Assert.Equal({"1"}, Names(Ask("RequestGarvolioDriverSheetsInfo", "IMEI", "356938035643809", "DriverID", 4711), Ns + "lsn_id"))
    End Sub
End Class
