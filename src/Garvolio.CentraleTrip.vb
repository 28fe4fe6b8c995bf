' Accepts one trip through a SOAP call and stores it as a new row in the Planning table, returning
' a GarvolioConfirmation that reports the outcome. Each call is written to the Windows event log,
' then the key is checked, then the car IMEI is checked against the blacklist, and only after both
' pass is a database connection opened. The client record found for the key fills the fields the
' caller cannot set (filter, tariff code) and supplies fallbacks (debtor). The same record also
' decides what message is returned after the insert succeeds.
Imports System.Web.Services
Imports System.Data.SqlClient

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Every rejection or failure inside the method comes back as ResultCode -1 with a text reason.
    ''' The logging, the key lookup and the client lookup run before the Try block, so any exception
    ''' they raise reaches the SOAP caller as a fault instead of a confirmation.
    ''' </summary>
    <WebMethod(Description:="Insert or update trip record in Taxis Garvolio network centrale - <A HREF='http://www.tripinfo.example'>More info</A>")> _
    Public Function InsertGarvolioTripToCentrale(ByVal GarvolioOwner As String, ByVal GarvolioTaxisnetKey As String, ByVal Trip As GarvolioPlanning, ByVal Language As String, ByVal CarIMEI As String) As GarvolioConfirmation
        ' CHECK PERMISSIONS


        Dim LogSource As String = "Taxis Garvolio Soap Server"
        Dim LogName As String = "Taxis Garvolio Soap Server"
        ' Trip.pla_id is read here, before any check, so a call with no Trip fails at this line
        ' with a NullReferenceException.
        Dim LogMessage As String = "InsertGarvolioTripToCentrale " & vbCrLf & "GarvolioOwner: " & GarvolioOwner & vbCrLf & "CarIMEI: " & CarIMEI & vbCrLf & "Trip ID: " & Trip.pla_id

        ' The event source is registered under LogName on first use, and later calls find it
        ' already there; WriteEntry needs that source to exist.
        If Not EventLog.SourceExists(LogSource) Then EventLog.CreateEventSource(LogSource, LogName)
        EventLog.WriteEntry(LogSource, LogMessage, EventLogEntryType.Information, 234)

        ' The key is checked before the blacklist, so an unknown key gets "USER NOT FOUND" even
        ' when the IMEI is also blocked.
        If Not CheckGarvolioKey(GarvolioTaxisnetKey) Then
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "USER NOT FOUND"}
        End If

        ' Only a count greater than zero blocks the car; zero or a negative value lets the insert
        ' go ahead.
        If CheckBlackList(CarIMEI) > 0 Then
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "BLOCKED"}
        End If

        Dim GarvolioClient As New GarvolioTaxisnetClient
        ' The client record from this lookup supplies tcl_debiteur, tcl_filter, tcl_tariefcode,
        ' tcl_tekst_type and tcl_tekst to the insert and to the reply below.
        GarvolioClient = GetGarvolioTaxisnetClientKey(GarvolioTaxisnetKey)


        ' BEGIN INSERT ACTION
        Dim mySQL As String = ""
        Dim myDBConnection As New SqlConnection
        Try
            ' The connection is opened inside the Try, so a bad connection string or an
            ' unreachable server comes back as a -1 confirmation carrying the exception text.
            myDBConnection.ConnectionString = BuildServiceConnectionString()
            myDBConnection.Open()

            Dim Confirmation As New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = "NO TRANSACTION"}

            ' Each column in the list lines up by position with a parameter of the same name in
            ' VALUES. Adding a column means editing the column list, the VALUES list and the
            ' Parameters.Add calls together.
            mySQL = "INSERT Planning (pla_bdr_id ,pla_datum, pla_tijdstip, pla_tijdstip_locatie, pla_extern, pla_taxis, pla_ophstraat, pla_ophnummer, pla_ophpostcode, pla_ophstad, pla_besstraat, pla_bestnummer, pla_bestpostcode, pla_beststad, pla_opmerking, pla_rolstoel, pla_combineren, pla_lopers, pla_rollers, pla_reiziger, pla_wagen, pla_chauffeur,pla_route, pla_van, pla_naar, pla_km_sqr, pla_soortvervoer, pla_soortwagen, pla_soortrit, pla_filter, pla_bedrag, pla_naam_reiziger, pla_status, pla_telefoon,pla_bellen, pla_voorin, pla_verwijzer, pla_reden, pla_machtiging, pla_begeleiding, pla_tekst, pla_rc, pla_tijdstip_toewijzen, pla_tijdstip_bestemmen, pla_tijdstip_vrijmelden, pla_uzovi, pla_vlucht, pla_iata,pla_vluchttijd, pla_oph_land, pla_best_land, pla_ophnummertoe, pla_bestnummertoe, pla_pasnummer, pla_start_straat, pla_start_stad, pla_eind_straat, pla_eind_stad, pla_odo_start, pla_odo_stop, pla_txtext_opmerking, pla_txtext_ontvanger, pla_txtext_vanaf, pla_txtext_actief, pla_tvtext_verwacht, pla_soap_status, pla_oph_latitude, pla_oph_longitude, pla_best_latitude,pla_best_longitude, pla_eigenaar, pla_tarief_bedrijf, pla_temp) VALUES(@pla_bdr_id, @pla_datum, @pla_tijdstip, @pla_tijdstip_locatie, @pla_extern, @pla_taxis,@pla_ophstraat, @pla_ophnummer, @pla_ophpostcode, @pla_ophstad, @pla_besstraat, @pla_bestnummer, @pla_bestpostcode, @pla_beststad, @pla_opmerking, @pla_rolstoel, @pla_combineren, @pla_lopers, @pla_rollers, @pla_reiziger, @pla_wagen, @pla_chauffeur, @pla_route, @pla_van, @pla_naar, @pla_km_sqr, @pla_soortvervoer, @pla_soortwagen, @pla_soortrit, @pla_filter, @pla_bedrag, @pla_naam_reiziger, @pla_status, @pla_telefoon, @pla_bellen, @pla_voorin, @pla_verwijzer, @pla_reden, @pla_machtiging, @pla_begeleiding, @pla_tekst, @pla_rc, @pla_tijdstip_toewijzen, @pla_tijdstip_bestemmen, @pla_tijdstip_vrijmelden, @pla_uzovi, @pla_vlucht, @pla_iata, @pla_vluchttijd, @pla_oph_land, @pla_best_land, @pla_ophnummertoe, @pla_bestnummertoe, " & _
            " @pla_pasnummer, @pla_start_straat, @pla_start_stad, @pla_eind_straat, @pla_eind_stad, @pla_odo_start, @pla_odo_stop, @pla_txtext_opmerking, @pla_txtext_ontvanger, @pla_txtext_vanaf, @pla_txtext_actief, @pla_tvtext_verwacht, @pla_soap_status, @pla_oph_latitude, @pla_oph_longitude, @pla_best_latitude,@pla_best_longitude, @pla_eigenaar, @pla_tarief_bedrijf, @pla_temp)"


            Dim myCmd As SqlCommand = New SqlCommand(mySQL, myDBConnection)

            myCmd.Parameters.Add("@pla_bdr_id", SqlDbType.Int).Value = Trip.pla_bdr_id
            myCmd.Parameters.Add("@pla_datum", SqlDbType.DateTime).Value = Trip.pla_datum
            myCmd.Parameters.Add("@pla_tijdstip", SqlDbType.DateTime).Value = Trip.pla_tijdstip
            myCmd.Parameters.Add("@pla_tijdstip_locatie", SqlDbType.DateTime).Value = Trip.pla_tijdstip_locatie
            myCmd.Parameters.Add("@pla_extern", SqlDbType.Int).Value = Trip.pla_extern
            myCmd.Parameters.Add("@pla_taxis", SqlDbType.Int).Value = Trip.pla_taxis
            myCmd.Parameters.Add("@pla_ophstraat", SqlDbType.Text).Value = Trip.pla_ophstraat
            myCmd.Parameters.Add("@pla_ophnummer", SqlDbType.Text).Value = Trip.pla_ophnummer
            myCmd.Parameters.Add("@pla_ophpostcode", SqlDbType.Text).Value = Trip.pla_ophpostcode
            myCmd.Parameters.Add("@pla_ophstad", SqlDbType.Text).Value = Trip.pla_ophstad
            myCmd.Parameters.Add("@pla_besstraat", SqlDbType.Text).Value = Trip.pla_besstraat
            myCmd.Parameters.Add("@pla_bestnummer", SqlDbType.Text).Value = Trip.pla_bestnummer
            myCmd.Parameters.Add("@pla_bestpostcode", SqlDbType.Text).Value = Trip.pla_bestpostcode
            myCmd.Parameters.Add("@pla_beststad", SqlDbType.Text).Value = Trip.pla_beststad
            myCmd.Parameters.Add("@pla_opmerking", SqlDbType.Text).Value = Trip.pla_opmerking
            myCmd.Parameters.Add("@pla_rolstoel", SqlDbType.Int).Value = Trip.pla_rolstoel
            myCmd.Parameters.Add("@pla_combineren", SqlDbType.Int).Value = Trip.pla_combineren
            myCmd.Parameters.Add("@pla_lopers", SqlDbType.Int).Value = Trip.pla_lopers
            myCmd.Parameters.Add("@pla_rollers", SqlDbType.Int).Value = Trip.pla_rollers

            ' A caller-supplied traveller id is kept only when it is positive; 0 or a negative
            ' value falls back to the client's debtor. For example, pla_reiziger = 0 stores
            ' tcl_debiteur.
            If Trip.pla_reiziger > 0 Then
                myCmd.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = Trip.pla_reiziger
            Else
                myCmd.Parameters.Add("@pla_reiziger", SqlDbType.Int).Value = GarvolioClient.tcl_debiteur
            End If

            myCmd.Parameters.Add("@pla_wagen", SqlDbType.Int).Value = Trip.pla_wagen
            myCmd.Parameters.Add("@pla_chauffeur", SqlDbType.Int).Value = Trip.pla_chauffeur
            myCmd.Parameters.Add("@pla_route", SqlDbType.Int).Value = Trip.pla_route
            myCmd.Parameters.Add("@pla_van", SqlDbType.Int).Value = Trip.pla_van
            myCmd.Parameters.Add("@pla_naar", SqlDbType.Int).Value = Trip.pla_naar
            myCmd.Parameters.Add("@pla_km_sqr", SqlDbType.Decimal).Value = Trip.pla_km_sqr

            ' In VB, Len of Nothing is 0, so both an empty string and Nothing store "P".
            If Len(Trip.pla_soortvervoer) > 0 Then
                myCmd.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = Trip.pla_soortvervoer
            Else
                myCmd.Parameters.Add("@pla_soortvervoer", SqlDbType.Text).Value = "P"
            End If

            myCmd.Parameters.Add("@pla_soortwagen", SqlDbType.Text).Value = Trip.pla_soortwagen
            myCmd.Parameters.Add("@pla_soortrit", SqlDbType.Text).Value = Trip.pla_soortrit
            ' The filter always comes from the client record for the key, whatever the Trip
            ' carries.
            myCmd.Parameters.Add("@pla_filter", SqlDbType.Text).Value = GarvolioClient.tcl_filter
            myCmd.Parameters.Add("@pla_bedrag", SqlDbType.Decimal).Value = Trip.pla_bedrag
            myCmd.Parameters.Add("@pla_naam_reiziger", SqlDbType.Text).Value = Trip.pla_naam_reiziger
            myCmd.Parameters.Add("@pla_status", SqlDbType.Text).Value = Trip.pla_status
            myCmd.Parameters.Add("@pla_telefoon", SqlDbType.Text).Value = Trip.pla_telefoon
            myCmd.Parameters.Add("@pla_bellen", SqlDbType.Int).Value = Trip.pla_bellen
            myCmd.Parameters.Add("@pla_voorin", SqlDbType.Int).Value = Trip.pla_voorin
            myCmd.Parameters.Add("@pla_verwijzer", SqlDbType.Int).Value = Trip.pla_verwijzer
            myCmd.Parameters.Add("@pla_reden", SqlDbType.Int).Value = Trip.pla_reden
            myCmd.Parameters.Add("@pla_machtiging", SqlDbType.Text).Value = Trip.pla_machtiging
            myCmd.Parameters.Add("@pla_begeleiding", SqlDbType.Int).Value = Trip.pla_begeleiding
            ' If(..., "") turns a Nothing text into an empty string, so this column is never given
            ' a null from the caller. The other text fields are passed through unchanged.
            myCmd.Parameters.Add("@pla_tekst", SqlDbType.Text).Value = If(Trip.pla_tekst, "")
            myCmd.Parameters.Add("@pla_rc", SqlDbType.Int).Value = Trip.pla_rc
            myCmd.Parameters.Add("@pla_tijdstip_toewijzen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_toewijzen
            myCmd.Parameters.Add("@pla_tijdstip_bestemmen", SqlDbType.DateTime).Value = Trip.pla_tijdstip_bestemmen
            myCmd.Parameters.Add("@pla_tijdstip_vrijmelden", SqlDbType.DateTime).Value = Trip.pla_tijdstip_vrijmelden
            myCmd.Parameters.Add("@pla_uzovi", SqlDbType.Int).Value = Trip.pla_uzovi
            myCmd.Parameters.Add("@pla_vlucht", SqlDbType.Text).Value = Trip.pla_vlucht
            myCmd.Parameters.Add("@pla_iata", SqlDbType.Text).Value = Trip.pla_iata
            myCmd.Parameters.Add("@pla_vluchttijd", SqlDbType.DateTime).Value = Trip.pla_vluchttijd
            myCmd.Parameters.Add("@pla_oph_land", SqlDbType.Text).Value = Trip.pla_oph_land
            myCmd.Parameters.Add("@pla_best_land", SqlDbType.Text).Value = Trip.pla_best_land
            myCmd.Parameters.Add("@pla_ophnummertoe", SqlDbType.Text).Value = Trip.pla_ophnummertoe
            myCmd.Parameters.Add("@pla_bestnummertoe", SqlDbType.Text).Value = Trip.pla_bestnummertoe
            myCmd.Parameters.Add("@pla_pasnummer", SqlDbType.Text).Value = Trip.pla_pasnummer
            myCmd.Parameters.Add("@pla_start_straat", SqlDbType.Text).Value = Trip.pla_start_straat
            myCmd.Parameters.Add("@pla_start_stad", SqlDbType.Text).Value = Trip.pla_start_stad
            myCmd.Parameters.Add("@pla_eind_straat", SqlDbType.Text).Value = Trip.pla_eind_straat
            myCmd.Parameters.Add("@pla_eind_stad", SqlDbType.Text).Value = Trip.pla_eind_stad
            myCmd.Parameters.Add("@pla_odo_start", SqlDbType.Decimal).Value = Trip.pla_odo_start
            myCmd.Parameters.Add("@pla_odo_stop", SqlDbType.Decimal).Value = Trip.pla_odo_stop
            myCmd.Parameters.Add("@pla_txtext_opmerking", SqlDbType.Text).Value = Trip.pla_txtext_opmerking
            myCmd.Parameters.Add("@pla_txtext_ontvanger", SqlDbType.Text).Value = Trip.pla_txtext_ontvanger
            myCmd.Parameters.Add("@pla_txtext_vanaf", SqlDbType.DateTime).Value = Trip.pla_txtext_vanaf
            myCmd.Parameters.Add("@pla_txtext_actief", SqlDbType.Int).Value = Trip.pla_txtext_actief
            myCmd.Parameters.Add("@pla_tvtext_verwacht", SqlDbType.DateTime).Value = Trip.pla_tvtext_verwacht
            myCmd.Parameters.Add("@pla_soap_status", SqlDbType.Int).Value = Trip.pla_soap_status
            myCmd.Parameters.Add("@pla_oph_latitude", SqlDbType.Decimal).Value = Trip.pla_oph_latitude
            myCmd.Parameters.Add("@pla_oph_longitude", SqlDbType.Decimal).Value = Trip.pla_oph_longitude
            myCmd.Parameters.Add("@pla_best_latitude", SqlDbType.Decimal).Value = Trip.pla_best_latitude
            myCmd.Parameters.Add("@pla_best_longitude", SqlDbType.Decimal).Value = Trip.pla_best_longitude
            ' The owner column always gets "000". The GarvolioOwner argument is only written to
            ' the event log and is never stored.
            myCmd.Parameters.Add("@pla_eigenaar", SqlDbType.Text).Value = "000"
            ' The tariff code also comes from the client record for the key, not from the Trip.
            myCmd.Parameters.Add("@pla_tarief_bedrijf", SqlDbType.Int).Value = GarvolioClient.tcl_tariefcode
            ' The car IMEI checked against the blacklist above is stored in pla_temp.
            myCmd.Parameters.Add("@pla_temp", SqlDbType.Text).Value = CarIMEI


            ' The affected-row count becomes ResultCode, so a stored row gives a positive code.
            ' That sets it apart from the -1 used by every rejection and caught exception.
            Confirmation.ResultCode = myCmd.ExecuteNonQuery  'min Inserted records equals 1
            Confirmation.ResultMessage = "INSERTED"

            ' tcl_tekst_type selects the reply text. With 0, "INSERTED" is replaced by tcl_tekst
            ' alone. With 1, it becomes tcl_tekst, a space, then the CheckTaxisnetTrip result for
            ' the IMEI. Any other value keeps "INSERTED".
            If GarvolioClient.tcl_tekst_type = 0 Then
                Confirmation.ResultMessage = GarvolioClient.tcl_tekst
            End If

            ' CheckTaxisnetTrip runs after the row is already written. If it throws, the Catch
            ' returns -1 even though the insert has succeeded.
            If GarvolioClient.tcl_tekst_type = 1 Then
                Confirmation.ResultMessage = GarvolioClient.tcl_tekst & " " & CheckTaxisnetTrip(CarIMEI)
            End If

            Return Confirmation


        Catch ex As Exception
            ' This catches everything from opening the connection through building the reply. The
            ' caller gets ResultCode -1 and the exception's own message in place of a fixed text.
            Return New GarvolioConfirmation With {.ResultCode = -1, .ResultMessage = ex.Message}
        Finally
            ' Finally runs on every path out of the Try, including the Return statements, so the
            ' connection is closed whether the insert succeeded or threw.
            myDBConnection.Close()
        End Try
    End Function


End Class
