' Booking, updating and deleting trips.
Public Class TripBookingTests

    <Fact>
    Public Sub InsertGarvolioTripInsertsThenUpdatesTheSameTrip()
        ' No pla_id is sent, so external trip 7001 is inserted. The amount 23.50 is stored as the
        ' decimal 23.5. The service itself fills passenger 301, tariff company 7 and transport
        ' type P, none of which the request carried.
        Dim inserted = Ask("InsertGarvolioTrip", "Trip", Struct("GarvolioPlanning", "pla_bdr_id", 1, "pla_extern", 7001, "pla_taxis", 12, "pla_status", "W", "pla_ophstraat", "Dam", "pla_ophstad", "Amsterdam", "pla_bedrag", "23.50"))
        Assert.Equal("INSERTED", Field(inserted, "ResultMessage"))
        Dim trip = Db.Rows("select pla_id, pla_ophstraat, pla_bedrag, pla_reiziger, pla_tarief_bedrijf, pla_soortvervoer from Planning where pla_extern_ritnummer = 7001").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Dam", 23.5D, 301, 7, "P"}, {trip("pla_ophstraat"), trip("pla_bedrag"), trip("pla_reiziger"), trip("pla_tarief_bedrijf"), trip("pla_soortvervoer")})
        ' Sending the stored pla_id back updates that same row, and the start and end street and
        ' city fields now take the new values.
        Dim updated = Ask("InsertGarvolioTrip", "Trip", Struct("GarvolioPlanning", "pla_id", trip("pla_id"), "pla_extern", 7001, "pla_taxis", 12, "pla_ophstraat", "Rokin", "pla_start_stad", "Diemen", "pla_eind_straat", "Kalverstraat", "pla_eind_stad", "Amstelveen"))
        Assert.Equal({"1", "UPDATED"}, {Field(updated, "ResultCode"), Field(updated, "ResultMessage")})
        Assert.Equal({"Rokin", "Diemen", "Kalverstraat", "Amstelveen"}, Db.Values("select pla_ophstraat, pla_start_stad, pla_eind_straat, pla_eind_stad from Planning where pla_id = @id", "@id", trip("pla_id")))
        ' After the insert and the update, two transactions with code 91 or 92 carry the external
        ' number 7001 as their remark.
        Assert.Equal(2, CInt(Db.Scalar("select count(*) from Transacties where tra_code in (91, 92) and tra_opmerking = '7001'")))
    End Sub

    <Fact>
    Public Sub InsertGarvolioTripFromDossierStoresTheProjectAsOwner()
        ' The project number PRJ-9 is stored as pla_eigenaar, the trip's owner.
        Dim result = Ask("InsertGarvolioTripFromDossier", "Trip", Struct("GarvolioPlanningDossier", "pla_bdr_id", 1, "pla_extern", 7101, "pla_taxis", 12, "pla_status", "W", "pla_extern_projectnummer", "PRJ-9", "pla_beststad", "Utrecht"))
        Assert.Equal("INSERTED", Field(result, "ResultMessage"))
        Assert.Equal("PRJ-9|Utrecht", Db.Scalar("select pla_eigenaar + '|' + pla_beststad from Planning where pla_extern_ritnummer = 7101"))
        Dim id As String = Db.Scalar("select pla_id from Planning where pla_extern_ritnummer = 7101")
        Dim again = Ask("InsertGarvolioTripFromDossier", "Trip", Struct("GarvolioPlanningDossier", "pla_id", id, "pla_bdr_id", 1, "pla_extern", 7101, "pla_taxis", 12, "pla_status", "W", "pla_extern_projectnummer", "PRJ-9", "pla_ophstraat", "Neude", "pla_eind_stad", "Zeist", "pla_txtext_ontvanger", "balie"))
        Assert.Equal("UPDATED", Field(again, "ResultMessage"))
        ' HAVING count(*) = 1 returns no row when a second trip with number 7101 exists, and
        ' Scalar then gives Nothing. The check therefore proves the update changed the row rather
        ' than adding one.
        Assert.Equal("Neude", Db.Scalar("select min(pla_ophstraat) from Planning where pla_extern_ritnummer = 7101 having count(*) = 1"))
        Assert.Equal({"Zeist", "balie"}, Db.Values("select pla_eind_stad, pla_txtext_ontvanger from Planning where pla_extern_ritnummer = 7101"))
    End Sub

    <Fact>
    Public Sub InsertGarvolioOwnedTripNeedsAKnownOwnerAndUpdatesItsOwnTrip()
        Dim trip = Struct("GarvolioPlanning", "pla_bdr_id", 1, "pla_extern", 7201, "pla_taxis", 12, "pla_status", "W", "pla_ophstraat", "Spui")
        ' Unknown owner NOBODY is refused. The same trip is then inserted for PARTNER1, which is
        ' stored as its owner.
        Assert.Equal("OWNER NOT FOUND", Field(Ask("InsertGarvolioOwnedTrip", "Owner", "NOBODY", "Trip", trip), "ResultMessage"))
        Assert.Equal("INSERTED", Field(Ask("InsertGarvolioOwnedTrip", "Owner", "PARTNER1", "Trip", trip), "ResultMessage"))
        Assert.Equal("PARTNER1", Db.Scalar("select pla_eigenaar from Planning where pla_extern_ritnummer = 7201"))
        Assert.Equal("INSERTED", Field(Ask("InsertGarvolioOwnedTrip", "Owner", "PARTNER1", "Trip", Struct("GarvolioPlanning", "pla_bdr_id", 1, "pla_extern", 7202, "pla_taxis", 12, "pla_status", "W", "pla_ophstraat", "Spui")), "ResultMessage"))
        Dim id As String = Db.Scalar("select pla_id from Planning where pla_extern_ritnummer = 7201")
        Dim moved = Struct("GarvolioPlanning", "pla_id", id, "pla_bdr_id", 1, "pla_extern", 7201, "pla_taxis", 12, "pla_status", "W", "pla_ophstraat", "Plein", "pla_eind_stad", "Delft")
        Dim updated = Ask("InsertGarvolioOwnedTrip", "Owner", "PARTNER1", "Trip", moved)
        Assert.Equal({"1", "UPDATED"}, {Field(updated, "ResultCode"), Field(updated, "ResultMessage")})
        Assert.Equal("Delft", Db.Scalar("select pla_eind_stad from Planning where pla_extern_ritnummer = 7201"))
        Assert.Equal({"Plein", "Spui"}, {Db.Scalar("select pla_ophstraat from Planning where pla_extern_ritnummer = 7201"), Db.Scalar("select pla_ophstraat from Planning where pla_extern_ritnummer = 7202")})
    End Sub

    <Fact>
    Public Sub InsertGarvolioTripFromSoaplinkPicksUpAtThePassengersAddress()
        ' This method takes the trip's fields as separate arguments, not a structure. Passenger
        ' 302's address fills the pickup with Damrak 5 A in Amsterdam.
        Dim result = Ask("InsertGarvolioTripFromSoaplink", "pla_naam_reiziger", "K. de Boer", "pla_opmerking", "", "pla_telefoon", "0201234567", "pla_tekst", "",
                          "pla_datum_tijd", "2026-12-21T08:30:00", "pla_lopers", 0, "pla_rollers", 0, "pla_rolstoel", 1, "pla_soortwagen", "", "pla_soortvervoer", "", "pla_rc", 0, "pla_reiziger", 302)
        Assert.Equal("INSERTED", Field(result, "ResultMessage"))
        Dim trip = Db.Rows("select pla_ophstraat, pla_ophnummer, pla_ophnummertoe, pla_ophstad, pla_rolstoel from Planning where pla_naam_reiziger = 'K. de Boer'").Rows(0)
        Assert.Equal({"Damrak", "5", "A", "Amsterdam", "1"}, trip.ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' Customer 301 has no taxis number, so no address is looked up: the pickup stays empty.
        Dim cash = Ask("InsertGarvolioTripFromSoaplink", "pla_naam_reiziger", "Contant", "pla_opmerking", "", "pla_telefoon", "", "pla_tekst", "",
                       "pla_datum_tijd", "2026-12-21T09:00:00", "pla_lopers", 0, "pla_rollers", 0, "pla_rolstoel", 0, "pla_soortwagen", "", "pla_soortvervoer", "", "pla_rc", 0, "pla_reiziger", 301)
        Assert.Equal("INSERTED", Field(cash, "ResultMessage"))
        Assert.Equal("", Db.Scalar("select pla_ophstraat from Planning where pla_naam_reiziger = 'Contant'"))
    End Sub

    <Fact>
    Public Sub InsertGarvolioTripToCentraleChecksTheKeyAndTheBlockList()
        Dim trip = Struct("GarvolioPlanning", "pla_bdr_id", 1, "pla_extern", 7301, "pla_taxis", 12, "pla_status", "W", "pla_ophstad", "Den Haag")
        ' This method logs in with owner and key instead of a terminal, and a wrong key gives USER
        ' NOT FOUND. The block list is checked by IMEI.
        Assert.Equal("USER NOT FOUND", Field(Soap.Call("InsertGarvolioTripToCentrale", "GarvolioOwner", "P", "GarvolioTaxisnetKey", "WRONG", "Trip", trip, "Language", "NL", "CarIMEI", "1"), "ResultMessage"))
        Assert.Equal("BLOCKED", Field(Soap.Call("InsertGarvolioTripToCentrale", "GarvolioOwner", "P", "GarvolioTaxisnetKey", "TN-KEY-1", "Trip", trip, "Language", "NL", "CarIMEI", "999000111"), "ResultMessage"))
        ' An accepted trip answers 1 with a Dutch message. It is stored with passenger 302, filter
        ' NET, tariff company 8, and the sending IMEI in pla_temp.
        Dim result = Soap.Call("InsertGarvolioTripToCentrale", "GarvolioOwner", "P", "GarvolioTaxisnetKey", "TN-KEY-1", "Trip", trip, "Language", "NL", "CarIMEI", "356000111")
        Assert.Equal({"1", "Rit ontvangen"}, {Field(result, "ResultCode"), Field(result, "ResultMessage")})
        Dim row = Db.Rows("select pla_reiziger, pla_filter, pla_tarief_bedrijf, pla_temp from Planning where pla_extern = 7301").Rows(0)
        Assert.Equal({"302", "NET", "8", "356000111"}, row.ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub InsertUpdateGarvolioTripFromClientConnectsThroughItsKeyFile()
        ' The service finds a client's key file by the key's name in src, so the service's own
        ' TaxisGarvolioSoap.dat is copied under that name. Overwrite is on, so a leftover copy
        ' cannot fail the copy. The file is deleted in Finally even when an assertion fails.
        Dim keyFile As String = IO.Path.Combine(Soap.SourceFolder, "CLIENTKEY1.dat")
        IO.File.Copy(IO.Path.Combine(Soap.SourceFolder, "TaxisGarvolioSoap.dat"), keyFile, True)
        Try
            ' ResultActioncode 1 inserts, 2 updates and 3 deletes, as the steps below show. The
            ' client's pla_id 8801 is stored as pla_taxis, which is how the rows are found.
            Dim trip = Function(action As Integer, street As String) Struct("GarvolioTripExtended", "ResultActioncode", action, "pla_id", "8801", "pla_bdr_id", 1, "pla_status", "W", "pla_ophstraat", street)
            ' The pla_vlucht element is left out altogether. The insert still succeeds, stores an
            ' empty flight field, and puts the key in pla_temp.
            Dim withoutFlight = trip(1, "Coolsingel").Where(Function(e) e.Name.LocalName <> "pla_vlucht").ToArray()
            Assert.Equal("INSERTED", Field(Soap.Call("InsertUpdateGarvolioTripFromClient", "GarvolioKey", "CLIENTKEY1", "Trip", withoutFlight), "ResultMessage"))
            Assert.Equal("CLIENTKEY1|Coolsingel|", Db.Scalar("select pla_temp + '|' + pla_ophstraat + '|' + pla_vlucht from Planning where pla_taxis = 8801"))
            Soap.Call("InsertUpdateGarvolioTripFromClient", "GarvolioKey", "CLIENTKEY1", "Trip", trip(2, "Blaak"))
            Assert.Equal("Blaak", Db.Scalar("select pla_ophstraat from Planning where pla_taxis = 8801"))
            Soap.Call("InsertUpdateGarvolioTripFromClient", "GarvolioKey", "CLIENTKEY1", "Trip", trip(3, ""))
            Assert.Equal(0, CInt(Db.Scalar("select count(*) from Planning where pla_taxis = 8801")))
        Finally
            IO.File.Delete(keyFile)
        End Try
        ' No key file exists for NOKEYFILE, so the call answers ResultCode -1.
        Assert.Equal("-1", Field(Soap.Call("InsertUpdateGarvolioTripFromClient", "GarvolioKey", "NOKEYFILE", "Trip", Struct("GarvolioTripExtended", "ResultActioncode", 1)), "ResultCode"))
    End Sub

    <Fact>
    Public Sub DeleteCallsMarkOnlyWaitingTripsTheyMayReach()
        ' An unknown dossier gives NO AUTORISATION. Dossier 501 with trip 2 gives 0, and only trip
        ' 1 gets the customer removal remark.
        Assert.Equal("NO AUTORISATION", Field(Ask("DeleteGarvolioTripFromDossier", "Dossier", 999, "TripID", 1), "ResultMessage"))
        ' Trip 1 belongs to dossier 501, trip 2 does not.
        Assert.Equal("0", Field(Ask("DeleteGarvolioTripFromDossier", "Dossier", 501, "TripID", 2), "ResultCode"))
        Dim flagged = Ask("DeleteGarvolioTripFromDossier", "Dossier", 501, "TripID", 1)
        Assert.Equal({"1", "FLAGGED"}, {Field(flagged, "ResultCode"), Field(flagged, "ResultMessage")})
        Assert.Equal({"(VERWIJDERD DOOR KLANT)", ""}, {Db.Scalar("select pla_opmerking from Planning where pla_id = 1"), Db.Scalar("select pla_opmerking from Planning where pla_id = 2")})
        ' Deleting by internal id marks trip 2 with a remark that names terminal 12. The call for
        ' trip 3 leaves its remark empty, and its answer is not checked.
        Assert.Equal("MARKED", Field(Ask("DeleteGarvolioTripByInternalID", "TripID", 2), "ResultMessage"))
        Ask("DeleteGarvolioTripByInternalID", "TripID", 3)
        Assert.Equal({"(VERWIJDERD DOOR 12)", ""}, {Db.Scalar("select pla_opmerking from Planning where pla_id = 2"), Db.Scalar("select pla_opmerking from Planning where pla_id = 3")})
        ' External number 0 gives NOT ALLOWED, while 9002 marks trip 2. The three code 93
        ' transactions match the three calls answered FLAGGED or MARKED.
        Assert.Equal("NOT ALLOWED", Field(Ask("DeleteGarvolioTripByExternalID", "TripExternal", 0, "TripID", 2), "ResultMessage"))
        Assert.Equal("MARKED", Field(Ask("DeleteGarvolioTripByExternalID", "TripExternal", 9002, "TripID", 2), "ResultMessage"))
        Assert.Equal(3, CInt(Db.Scalar("select count(*) from Transacties where tra_code = 93")))
    End Sub

    <Fact>
    Public Sub BookingRefusesAWrongLogin()
        ' The empty planning structure holds only defaults. The wrong password is refused with -1
        ' and USER NOT FOUND.
        Dim result = Soap.Call("InsertGarvolioTrip", "Terminal", "12", "Logincode", "4712", "Password", "wrong", "Trip", Struct("GarvolioPlanning"))
        Assert.Equal({"-1", "USER NOT FOUND"}, {Field(result, "ResultCode"), Field(result, "ResultMessage")})
    End Sub
End Class
