' Exposes SOAP methods that first authenticate the caller by passing Terminal, Logincode and
' Password to CheckUser. After that, a method either validates a Taxibon, inserts or updates a row
' in Reizigers or Adressen, or records a fuel stop in brandstof. The upsert methods choose between
' INSERT and UPDATE with an existence check (CheckCustomer or CheckAddress) made before their own
' connection opens. They then run one parameterized statement on a connection built by
' BuildServiceConnectionString and close it in Finally. Every method answers with a
' GarvolioConfirmation whose ResultCode is -1 on rejection or on a caught exception. Otherwise
' ResultCode is 0 for a valid Taxibon, or the row count from ExecuteNonQuery for the database
' writes.
Imports System.Web.Services
Imports System.Data.SqlClient
Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Logs the request first, then checks the user and only after that the Taxibon. Success is
    ''' ResultCode 0 with "SUCCESS". Every failure is -1, and only ResultMessage tells an unknown
    ''' user, an invalid Taxibon and an exception apart.
    ''' </summary>
    <WebMethod(Description:="Check Taxibon validity on Taxis Garvolio server")> _
    Public Function CheckGarvolioTaxibon(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Taxibon As String) As GarvolioConfirmation
        Try
            Dim LogboekTekst As String
            Dim SourceName As String
            Dim LogName As String
            SourceName = "Taxis Garvolio Soap Server"
            LogName = "Taxis Garvolio Soap Server"
            ' The Password argument is left out of the logged text; Terminal, Logincode and
            ' Taxibon each go on their own line.
            LogboekTekst = "CheckGarvolioTaxibon " + vbNewLine + "Terminal: " + Terminal + vbNewLine + "Logincode: " + Logincode + vbNewLine + "Taxibon: " + Taxibon

            ' SourceExists and CreateEventSource run inside the Try, so a process without rights
            ' to read or register event sources fails here. The Catch then returns -1 with that
            ' exception's message before any user or Taxibon check has run.
            If Not System.Diagnostics.EventLog.SourceExists(SourceName) Then
                System.Diagnostics.EventLog.CreateEventSource(SourceName, LogName)
            End If
            System.Diagnostics.EventLog.WriteEntry(SourceName, LogboekTekst, EventLogEntryType.Information, 234)
            If Not System.Diagnostics.EventLog.SourceExists(SourceName) Then
                System.Diagnostics.EventLog.CreateEventSource(SourceName, LogName)

            End If
            System.Diagnostics.EventLog.WriteEntry(SourceName, LogboekTekst, EventLogEntryType.Information, 234)

            Dim ReturnObject As New GarvolioConfirmation

            ' The user check comes first, so a bad login always reports "USER NOT FOUND" even when
            ' the Taxibon is also invalid, and CheckTaxibon is never called for it.
            If CheckUser(Terminal, Logincode, Password) = True Then
                If CheckTaxibon(Taxibon) = True Then
                    ' Here 0 means success, while the insert methods below put an affected row
                    ' count in ResultCode. Callers must read the code per method.
                    ReturnObject.ResultCode = 0
                    ReturnObject.ResultMessage = "SUCCESS"
                    Return ReturnObject
                Else
                    ReturnObject.ResultCode = -1
                    ReturnObject.ResultMessage = "TAXIBON INVALID"
                    Return ReturnObject
                End If
            Else
                ReturnObject.ResultCode = -1
                ReturnObject.ResultMessage = "USER NOT FOUND"
                Return ReturnObject
            End If
        Catch ex As Exception
            ' Any exception, whether from event logging, CheckUser or CheckTaxibon, ends up here.
            ' It is turned into a normal -1 answer rather than a SOAP fault.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        End Try

    End Function
    ''' <summary>
    ''' Authenticates, picks INSERT or UPDATE by whether CheckCustomer finds Customer.rei_taxis, and
    ''' reports the affected row count. Authentication and the existence check sit outside the Try.
    ''' An exception there, including a NullReferenceException when Customer is Nothing, reaches the
    ''' caller as a SOAP fault instead of a -1 confirmation.
    ''' </summary>
    <WebMethod(Description:="Insert or update customer record in Taxis Garvolio database")> _
    Public Function InsertGarvolioCustomer(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Customer As GarvolioCustomer) As GarvolioConfirmation
        If Not CheckUser(Terminal, Logincode, Password) = True Then
            Dim newReturn As New GarvolioConfirmation
            With newReturn
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return newReturn
        End If
        Dim isUpdate As Boolean = False
        ' The insert-or-update choice rests on rei_taxis, and the UPDATE matches the row on it too.
        isUpdate = CheckCustomer(Customer.rei_taxis)
        Dim strQuery As String = ""
        ' The connection is created before the Try so the Finally can close it on every path,
        ' including when Open itself throws.
        Dim cn As New SqlConnection
        Try
            cn.ConnectionString = BuildServiceConnectionString()

            cn.Open()
            ' isUpdate is a Boolean, so exactly one of the two branches below runs. This default
            ' -1 "NO TRANSACTION" is therefore always overwritten unless an exception is thrown
            ' first.
            Dim okay As New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "NO TRANSACTION"}
            If Not isUpdate = True Then
                ' Parameters are bound by name, so the Add calls below can come in a different
                ' order from this column list. The column re_geslacht is filled from
                ' Customer.rei_geslacht through @re_geslacht.
                strQuery = "INSERT INTO Reizigers (rei_bdr_id ,rei_voornaam, rei_tussenvoegsel  , rei_naam, rei_taxis, rei_rolstoel, rei_voorin, rei_combineren, rei_begeleiding, rei_extern, rei_primair, rei_uzovi, rei_gebdatum, rei_zf_nummer, rei_bsn, re_geslacht,  rei_voorletters, rei_rc, rei_email, rei_bedrijfsnaam, rei_geenbus, rei_aanhefnaam, rei_bank, rei_bank_naam, rei_btwnummer, rei_boekhouding, rei_betalende, rei_zone, rei_zoekcode, rei_kvk, rei_col_tariefletter, rei_col_vervoersoort, rei_col_gezinspas, rei_col_rekenregel,rei_secundair, rei_filter, rei_subcentrale, rei_col_hoofd, rei_bellen) VALUES(@rei_bdr_id ,@rei_voornaam, @rei_tussenvoegsel  , @rei_naam, @rei_taxis, @rei_rolstoel, @rei_voorin, @rei_combineren, @rei_begeleiding, @rei_extern, @rei_primair, @rei_uzovi, @rei_gebdatum, @rei_zf_nummer, @rei_bsn, @re_geslacht,  @rei_voorletters, @rei_rc, @rei_email, @rei_bedrijfsnaam, @rei_geenbus, @rei_aanhefnaam, @rei_bank, @rei_bank_naam, @rei_btwnummer, @rei_boekhouding, @rei_betalende, @rei_zone, @rei_zoekcode, @rei_kvk, @rei_col_tariefletter, @rei_col_vervoersoort, @rei_col_gezinspas, @rei_col_rekenregel,@rei_secundair, @rei_filter, @rei_subcentrale, @rei_col_hoofd, @rei_bellen) "
                Dim ncmd As New SqlCommand(strQuery, cn)
                ncmd.Parameters.Add("@rei_bdr_id", SqlDbType.Int).Value = Customer.rei_bdr_id
                ncmd.Parameters.Add("@rei_gebdatum", SqlDbType.DateTime).Value = Customer.rei_gebdatum
                ncmd.Parameters.Add("@rei_rolstoel", SqlDbType.Int).Value = Customer.rei_rolstoel
                ncmd.Parameters.Add("@rei_voorin", SqlDbType.Int).Value = Customer.rei_voorin
                ncmd.Parameters.Add("@rei_combineren", SqlDbType.Int).Value = Customer.rei_combineren
                ncmd.Parameters.Add("@rei_begeleiding", SqlDbType.Int).Value = Customer.rei_begeleiding
                ncmd.Parameters.Add("@rei_extern", SqlDbType.Int).Value = Customer.rei_extern
                ncmd.Parameters.Add("@rei_primair", SqlDbType.Int).Value = Customer.rei_primair
                ncmd.Parameters.Add("@rei_secundair", SqlDbType.Int).Value = Customer.rei_secundair
                ncmd.Parameters.Add("@rei_taxis", SqlDbType.Int).Value = Customer.rei_taxis
                ' If a string property is Nothing, the parameter's Value stays null. SqlClient
                ' then treats the parameter as not supplied, so the statement fails and the Catch
                ' returns -1 with the server message. Storing NULL takes DBNull.Value.
                ncmd.Parameters.Add("@rei_voornaam", SqlDbType.Text).Value = Customer.rei_voornaam
                ncmd.Parameters.Add("@rei_tussenvoegsel", SqlDbType.Text).Value = Customer.rei_tussenvoegsel
                ncmd.Parameters.Add("@rei_naam", SqlDbType.Text).Value = Customer.rei_naam
                ncmd.Parameters.Add("@rei_uzovi", SqlDbType.Int).Value = Customer.rei_uzovi
                ncmd.Parameters.Add("@rei_zf_nummer", SqlDbType.Text).Value = Customer.rei_zf_nummer
                ncmd.Parameters.Add("@rei_bsn", SqlDbType.Text).Value = Customer.rei_bsn
                ncmd.Parameters.Add("@re_geslacht", SqlDbType.Int).Value = Customer.rei_geslacht
                ncmd.Parameters.Add("@rei_voorletters", SqlDbType.Text).Value = Customer.rei_voorletters
                ncmd.Parameters.Add("@rei_rc", SqlDbType.Int).Value = Customer.rei_rc
                ncmd.Parameters.Add("@rei_email", SqlDbType.Text).Value = Customer.rei_email
                ncmd.Parameters.Add("@rei_bedrijfsnaam", SqlDbType.Text).Value = Customer.rei_bedrijfsnaam
                ncmd.Parameters.Add("@rei_geenbus", SqlDbType.Int).Value = Customer.rei_geenbus
                ncmd.Parameters.Add("@rei_aanhefnaam", SqlDbType.Text).Value = Customer.rei_aanhefnaam
                ncmd.Parameters.Add("@rei_bank", SqlDbType.Text).Value = Customer.rei_bank
                ncmd.Parameters.Add("@rei_bank_naam", SqlDbType.Text).Value = Customer.rei_bank_naam
                ncmd.Parameters.Add("@rei_btwnummer", SqlDbType.Text).Value = Customer.rei_btwnummer
                ncmd.Parameters.Add("@rei_boekhouding", SqlDbType.Text).Value = Customer.rei_boekhouding
                ncmd.Parameters.Add("@rei_betalende", SqlDbType.Int).Value = Customer.rei_betalende
                ncmd.Parameters.Add("@rei_zone", SqlDbType.Int).Value = Customer.rei_zone
                ncmd.Parameters.Add("@rei_zoekcode", SqlDbType.Text).Value = Customer.rei_zoekcode
                ncmd.Parameters.Add("@rei_kvk", SqlDbType.Text).Value = Customer.rei_kvk
                ncmd.Parameters.Add("@rei_col_tariefletter", SqlDbType.Text).Value = Customer.rei_col_tariefletter
                ncmd.Parameters.Add("@rei_col_vervoersoort", SqlDbType.Text).Value = Customer.rei_col_vervoersoort
                ncmd.Parameters.Add("@rei_col_gezinspas", SqlDbType.Int).Value = Customer.rei_col_gezinspas
                ncmd.Parameters.Add("@rei_col_rekenregel", SqlDbType.Int).Value = Customer.rei_col_rekenregel
                ncmd.Parameters.Add("@rei_filter", SqlDbType.Text).Value = Customer.rei_filter
                ncmd.Parameters.Add("@rei_subcentrale", SqlDbType.Int).Value = Customer.rei_subcentrale
                ncmd.Parameters.Add("@rei_col_hoofd", SqlDbType.Int).Value = Customer.rei_col_hoofd
                ncmd.Parameters.Add("@rei_bellen", SqlDbType.Int).Value = Customer.rei_bellen
                ' ResultCode becomes the row count that ExecuteNonQuery reports, so a successful
                ' insert yields a positive code paired with "INSERTED".
                okay.ResultCode = ncmd.ExecuteNonQuery()
                okay.ResultMessage = "INSERTED"
            End If
            If isUpdate = True Then
                ' Every listed column is overwritten with the caller's values, so a field left at
                ' its default in Customer replaces what is stored. rei_taxis is set to the same
                ' value the WHERE matches on. Every row sharing that rei_taxis is updated, and
                ' ResultCode then counts all of them.
                strQuery = "UPDATE reizigers set rei_bdr_id=@rei_bdr_id, rei_gebdatum=@rei_gebdatum, rei_rolstoel=@rei_rolstoel, rei_voorin=@rei_voorin, rei_combineren=@rei_combineren, rei_begeleiding=@rei_begeleiding, rei_extern=@rei_extern, rei_primair=@rei_primair, rei_secundair=@rei_secundair, " & _
                " rei_taxis=@rei_taxis, rei_voornaam=@rei_voornaam, rei_tussenvoegsel=@rei_tussenvoegsel, rei_naam=@rei_naam, rei_uzovi=@rei_uzovi, " & _
                " rei_betalende=@rei_betalende, rei_zone=@rei_zone, rei_zoekcode=@rei_zoekcode, " & _
                " rei_bank=@rei_bank, rei_bank_naam=@rei_bank_naam, rei_btwnummer=@rei_btwnummer, rei_boekhouding=@rei_boekhouding," & _
                "rei_zf_nummer=@rei_zf_nummer, rei_bsn=@rei_bsn, re_geslacht=@re_geslacht, rei_voorletters=@rei_voorletters, rei_rc=@rei_rc, rei_email=@rei_email, rei_bedrijfsnaam=@rei_bedrijfsnaam, rei_geenbus=@rei_geenbus, rei_aanhefnaam=@rei_aanhefnaam, " & _
                " rei_kvk=@rei_kvk, rei_col_tariefletter=@rei_col_tariefletter, rei_col_vervoersoort=@rei_col_vervoersoort, " & _
                " rei_col_gezinspas=@rei_col_gezinspas, " & _
                " rei_col_rekenregel=@rei_col_rekenregel, rei_filter=@rei_filter, rei_subcentrale=@rei_subcentrale, " & _
                " rei_col_hoofd=@rei_col_hoofd, " & _
                " rei_bellen=@rei_bellen WHERE (rei_taxis = @rei_taxis)"
                Dim ncmd As New SqlCommand(strQuery, cn)
                ncmd.Parameters.Add("@rei_bdr_id", SqlDbType.Int).Value = Customer.rei_bdr_id
                ncmd.Parameters.Add("@rei_gebdatum", SqlDbType.DateTime).Value = Customer.rei_gebdatum
                ncmd.Parameters.Add("@rei_rolstoel", SqlDbType.Int).Value = Customer.rei_rolstoel
                ncmd.Parameters.Add("@rei_voorin", SqlDbType.Int).Value = Customer.rei_voorin
                ncmd.Parameters.Add("@rei_combineren", SqlDbType.Int).Value = Customer.rei_combineren
                ncmd.Parameters.Add("@rei_begeleiding", SqlDbType.Int).Value = Customer.rei_begeleiding
                ncmd.Parameters.Add("@rei_extern", SqlDbType.Int).Value = Customer.rei_extern
                ncmd.Parameters.Add("@rei_primair", SqlDbType.Int).Value = Customer.rei_primair
                ncmd.Parameters.Add("@rei_secundair", SqlDbType.Int).Value = Customer.rei_secundair
                ncmd.Parameters.Add("@rei_taxis", SqlDbType.Int).Value = Customer.rei_taxis
                ncmd.Parameters.Add("@rei_voornaam", SqlDbType.Text).Value = Customer.rei_voornaam
                ncmd.Parameters.Add("@rei_tussenvoegsel", SqlDbType.Text).Value = Customer.rei_tussenvoegsel
                ncmd.Parameters.Add("@rei_naam", SqlDbType.Text).Value = Customer.rei_naam
                ncmd.Parameters.Add("@rei_uzovi", SqlDbType.Int).Value = Customer.rei_uzovi
                ncmd.Parameters.Add("@rei_zf_nummer", SqlDbType.Text).Value = Customer.rei_zf_nummer
                ncmd.Parameters.Add("@rei_bsn", SqlDbType.Text).Value = Customer.rei_bsn
                ncmd.Parameters.Add("@re_geslacht", SqlDbType.Int).Value = Customer.rei_geslacht
                ncmd.Parameters.Add("@rei_voorletters", SqlDbType.Text).Value = Customer.rei_voorletters
                ncmd.Parameters.Add("@rei_rc", SqlDbType.Int).Value = Customer.rei_rc
                ncmd.Parameters.Add("@rei_email", SqlDbType.Text).Value = Customer.rei_email
                ncmd.Parameters.Add("@rei_bedrijfsnaam", SqlDbType.Text).Value = Customer.rei_bedrijfsnaam
                ncmd.Parameters.Add("@rei_geenbus", SqlDbType.Int).Value = Customer.rei_geenbus
                ncmd.Parameters.Add("@rei_aanhefnaam", SqlDbType.Text).Value = Customer.rei_aanhefnaam
                ncmd.Parameters.Add("@rei_bank", SqlDbType.Text).Value = Customer.rei_bank
                ncmd.Parameters.Add("@rei_bank_naam", SqlDbType.Text).Value = Customer.rei_bank_naam
                ncmd.Parameters.Add("@rei_btwnummer", SqlDbType.Text).Value = Customer.rei_btwnummer
                ncmd.Parameters.Add("@rei_boekhouding", SqlDbType.Text).Value = Customer.rei_boekhouding
                ncmd.Parameters.Add("@rei_betalende", SqlDbType.Int).Value = Customer.rei_betalende
                ncmd.Parameters.Add("@rei_zone", SqlDbType.Int).Value = Customer.rei_zone
                ncmd.Parameters.Add("@rei_zoekcode", SqlDbType.Text).Value = Customer.rei_zoekcode
                ncmd.Parameters.Add("@rei_kvk", SqlDbType.Text).Value = Customer.rei_kvk
                ncmd.Parameters.Add("@rei_col_tariefletter", SqlDbType.Text).Value = Customer.rei_col_tariefletter
                ncmd.Parameters.Add("@rei_col_vervoersoort", SqlDbType.Text).Value = Customer.rei_col_vervoersoort
                ncmd.Parameters.Add("@rei_col_gezinspas", SqlDbType.Int).Value = Customer.rei_col_gezinspas
                ncmd.Parameters.Add("@rei_col_rekenregel", SqlDbType.Int).Value = Customer.rei_col_rekenregel
                ncmd.Parameters.Add("@rei_filter", SqlDbType.Text).Value = Customer.rei_filter
                ncmd.Parameters.Add("@rei_subcentrale", SqlDbType.Int).Value = Customer.rei_subcentrale
                ncmd.Parameters.Add("@rei_col_hoofd", SqlDbType.Int).Value = Customer.rei_col_hoofd
                ncmd.Parameters.Add("@rei_bellen", SqlDbType.Int).Value = Customer.rei_bellen

                ncmd.Parameters.Add("@rei_id", SqlDbType.Int).Value = Customer.rei_id
                ' Returns 0 when no row has this rei_taxis. The message still reads "UPDATED", so
                ' callers must check for ResultCode 0.
                okay.ResultCode = ncmd.ExecuteNonQuery()
                okay.ResultMessage = "UPDATED"

            End If
            ' The code reaches this point only after one statement has run, so okay holds either
            ' the INSERT or the UPDATE outcome.
            Return okay
        Catch ex As Exception
            ' Failures from Open or ExecuteNonQuery, such as constraint or conversion errors, come
            ' back as -1 with the exception text. The Finally still closes the connection.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        Finally
            cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Adds or updates one Adressen row, choosing by adr_id. ResultCode carries the affected row
    ''' count, as in InsertGarvolioCustomer.
    ''' </summary>
    <WebMethod(Description:="Insert or update customer address in Taxis Garvolio database")> _
    Public Function InsertGarvolioCustomerAddress(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal Address As GarvolioCustomerAddress) As GarvolioConfirmation
        ' As in InsertGarvolioCustomer, this check and CheckAddress run outside the Try, so their
        ' exceptions surface as SOAP faults.
        If Not CheckUser(Terminal, Logincode, Password) = True Then
            Dim newReturn As New GarvolioConfirmation
            With newReturn
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return newReturn
        End If
        Dim isUpdate As Boolean = False
        ' The INSERT below does not include adr_id. Address.adr_id is used only for this choice
        ' and for the UPDATE's WHERE clause.
        isUpdate = CheckAddress(Address.adr_id)
        Dim strQuery As String = ""
        Dim cn As New SqlConnection
        Try
            cn.ConnectionString = BuildServiceConnectionString()

            cn.Open()
            Dim okay As New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "NO TRANSACTION"}

            If Not isUpdate = True Then
                ' adr_rei_id is written exactly as given. Nothing in this method checks it against
                ' Reizigers before the insert.
                strQuery = "INSERT INTO Adressen (adr_rei_id ,adr_straat, adr_huisnummer, adr_toevoeging, adr_postcode, adr_stad, adr_telefoon, adr_land, adr_gsm, adr_fax) VALUES(@adr_rei_id, @adr_straat, @adr_huisnummer, @adr_toevoeging, @adr_postcode, @adr_stad,@adr_telefoon, @adr_land, @adr_gsm, @adr_fax)"

                Dim ncmd As New SqlCommand(strQuery, cn)
                ncmd.Parameters.Add("@adr_rei_id", SqlDbType.Int).Value = Address.adr_rei_id
                ncmd.Parameters.Add("@adr_straat", SqlDbType.Text).Value = Address.adr_straat
                ncmd.Parameters.Add("@adr_huisnummer", SqlDbType.Text).Value = Address.adr_huisnummer
                ncmd.Parameters.Add("@adr_toevoeging", SqlDbType.Text).Value = Address.adr_toevoeging
                ncmd.Parameters.Add("@adr_postcode", SqlDbType.Text).Value = Address.adr_postcode
                ncmd.Parameters.Add("@adr_stad", SqlDbType.Text).Value = Address.adr_stad
                ncmd.Parameters.Add("@adr_telefoon", SqlDbType.Text).Value = Address.adr_telefoon
                ncmd.Parameters.Add("@adr_land", SqlDbType.Text).Value = Address.adr_land
                ncmd.Parameters.Add("@adr_gsm", SqlDbType.Text).Value = Address.adr_gsm
                ncmd.Parameters.Add("@adr_fax", SqlDbType.Text).Value = Address.adr_fax

                okay.ResultCode = ncmd.ExecuteNonQuery()
                okay.ResultMessage = "INSERTED"
            End If
            If isUpdate = True Then
                ' adr_rei_id is among the overwritten columns, so an update can also change which
                ' rei_id value the address row carries.
                strQuery = "UPDATE adressen set adr_rei_id=@adr_rei_id, adr_straat=@adr_straat, adr_huisnummer=@adr_huisnummer, adr_toevoeging=@adr_toevoeging, adr_postcode=@adr_postcode, adr_stad=@adr_stad, adr_telefoon=@adr_telefoon, adr_land=@adr_land, adr_gsm=@adr_gsm, " & _
                " adr_fax=@adr_fax WHERE (adr_id = @adr_id)"
                Dim ncmd As New SqlCommand(strQuery, cn)
                ' @adr_id is added along with the value columns. Because binding is by name, its
                ' position in this list has no effect.
                ncmd.Parameters.Add("@adr_id", SqlDbType.Int).Value = Address.adr_id
                ncmd.Parameters.Add("@adr_rei_id", SqlDbType.Int).Value = Address.adr_rei_id
                ncmd.Parameters.Add("@adr_straat", SqlDbType.Text).Value = Address.adr_straat
                ncmd.Parameters.Add("@adr_huisnummer", SqlDbType.Text).Value = Address.adr_huisnummer
                ncmd.Parameters.Add("@adr_toevoeging", SqlDbType.Text).Value = Address.adr_toevoeging
                ncmd.Parameters.Add("@adr_postcode", SqlDbType.Text).Value = Address.adr_postcode
                ncmd.Parameters.Add("@adr_stad", SqlDbType.Text).Value = Address.adr_stad
                ncmd.Parameters.Add("@adr_telefoon", SqlDbType.Text).Value = Address.adr_telefoon
                ncmd.Parameters.Add("@adr_land", SqlDbType.Text).Value = Address.adr_land
                ncmd.Parameters.Add("@adr_gsm", SqlDbType.Text).Value = Address.adr_gsm
                ncmd.Parameters.Add("@adr_fax", SqlDbType.Text).Value = Address.adr_fax

                okay.ResultCode = ncmd.ExecuteNonQuery()
                okay.ResultMessage = "UPDATED"

            End If
            Return okay
        Catch ex As Exception
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        Finally
            cn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Authenticates, logs the fuel stop to the event log, and calls UpdateSoapUser. It then
    ''' resolves the IMEI to a car with CheckImei and inserts one brandstof row for that car,
    ''' answering with the inserted row count or -1.
    ''' </summary>
    <WebMethod(Description:="Insert a new fuel stop on Taxis Garvolio server")> _
    Public Function InsertGarvolioFuelStop(ByVal Terminal As String, ByVal Logincode As String, ByVal Password As String, ByVal CarIMEI As String, ByVal Fuel As GarvolioFuel, ByVal CarGPS As GarvolioGPS) As GarvolioConfirmation
        ' Authentication runs before logging, so rejected logins leave no event log entry here,
        ' unlike CheckGarvolioTaxibon. That method logs before checking.
        If Not CheckUser(Terminal, Logincode, Password) = True Then
            Dim newReturn As New GarvolioConfirmation
            With newReturn
                .ResultCode = -1
                .ResultMessage = "USER NOT FOUND"
            End With
            Return newReturn
        End If
        Dim LogboekTekst As String
        Dim SourceName As String
        Dim LogName As String
        SourceName = "Taxis Garvolio Soap Server"
        LogName = "Taxis Garvolio Soap Server"
        ' This line and the event log calls below sit outside the Try. A Nothing CarGPS or Fuel,
        ' or missing event source rights, therefore produces a SOAP fault rather than a -1
        ' confirmation.
        LogboekTekst = "InsertGarvolioFuelStop " & vbNewLine & "Terminal: " & Terminal & vbNewLine & "Logincode: " & Logincode & vbNewLine & "CarIMEI: " & CarIMEI & vbNewLine & "GPS Latitude: " & CarGPS.Latitude & vbNewLine & "GPS Longitude: " & CarGPS.Longitude & vbNewLine & "GPS Speed: " & CarGPS.Speed & vbNewLine & "Fuel amount: " & Fuel.Amount & vbNewLine & "Fuel odometer: " & Fuel.Odometer & vbNewLine & "Fuel quantity: " & Fuel.Quantity

        If Not System.Diagnostics.EventLog.SourceExists(SourceName) Then
            System.Diagnostics.EventLog.CreateEventSource(SourceName, LogName)
        End If
        System.Diagnostics.EventLog.WriteEntry(SourceName, LogboekTekst, EventLogEntryType.Information, 234)
        ' Runs before the IMEI lookup, so it is called even when the IMEI later turns out to be
        ' unknown and the request ends with "NO AUTORISATION".
        UpdateSoapUser(Terminal, Logincode, CarIMEI, 104, SoapServerVersion, 0)


        Try
            Dim GarvolioWagen As New GarvolioWagen
            Dim okay As New GarvolioConfirmation
            ' The instance created above is replaced by CheckImei's result. An ID of 0 or below
            ' counts as an unknown car.
            GarvolioWagen = CheckImei(CarIMEI)
            If GarvolioWagen.ID > 0 Then

                Dim cn As New SqlConnection
                cn.ConnectionString = BuildServiceConnectionString()

                Dim strQuery As String = ""
                ' bra_odometer_vorig is computed in SQL as the highest bra_odometer_huidig already
                ' stored for this car, or 0 for its first stop. For example, with earlier readings
                ' of 1200 and 1500, a new stop with an odometer of 1800 stores huidig 1800 and
                ' vorig 1500. It takes the maximum, not the most recent value, so a lower reading
                ' sent after a higher one still gets the higher one as vorig.
                strQuery = "insert into brandstof (bra_wag_id, bra_bdr_id, bra_liters, bra_bedrag, bra_odometer_huidig, bra_odometer_vorig) VALUES (@bra_wag_id,@bra_bdr_id,@bra_liters, @bra_bedrag, @bra_odometer_huidig, isnull((select max(bra_odometer_huidig) from brandstof where bra_wag_id=@bra_wag_id),0))"
                Try
                    cn.Open()
                    Dim command As New SqlCommand(strQuery, cn)
                    ' AddWithValue takes its SQL type from the runtime types of GarvolioWagen.ID
                    ' and GarvolioWagen.Bedrijf, unlike the explicitly typed parameters that
                    ' follow.
                    command.Parameters.AddWithValue("@bra_wag_id", GarvolioWagen.ID)
                    command.Parameters.AddWithValue("@bra_bdr_id", GarvolioWagen.Bedrijf)
                    command.Parameters.Add("@bra_liters", SqlDbType.Int).Value = Fuel.Quantity
                    command.Parameters.Add("@bra_odometer_huidig", SqlDbType.Decimal).Value = Fuel.Odometer
                    command.Parameters.Add("@bra_bedrag", SqlDbType.Decimal).Value = Fuel.Amount
                    ' A successful single-row insert makes ResultCode the count ExecuteNonQuery
                    ' reports, paired with "SUCCESS".
                    okay.ResultCode = command.ExecuteNonQuery()
                    okay.ResultMessage = "SUCCESS"
                    Return okay
                Catch exx As Exception
                    ' This inner Catch handles errors from Open and the insert and returns -1 with
                    ' their message. The Finally then closes the connection.
                    okay.ResultCode = -1
                    okay.ResultMessage = exx.Message
                    Return okay
                Finally
                    cn.Close()
                End Try

            Else
                okay.ResultCode = -1
                okay.ResultMessage = "NO AUTORISATION"
                Return okay
            End If

        Catch ex As Exception
            ' Catches what the inner block does not cover, such as exceptions from CheckImei or
            ' from building the connection string, and returns them as -1 with the message.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}

        End Try
    End Function


End Class
