' Declares the public data structures that the Garvolio web service class carries: trip and
' planning records, GPS, fuel and taxameter readings, licence data, and wrappers that hold arrays
' of items. Each is a structure nested in the partial Garvolio class, so it is a value type named
' like Garvolio.GarvolioPlanning, and its public fields become XML elements in declaration order.
' Many types carry a result code and message beside their data. Wrapper types hold arrays of item
' structures, and each item may carry its own result code next to the wrapper's.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpApplication
Imports System.Data.OleDb
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports BrimeVan.Validations
Imports BrimeVan.ConversionFunctions
Imports BrimeVan.GarvolioSoapNS
Imports BrimeVan.TaxiNetRegioFunctions
Imports System.Net.Mail
Imports System.Math
Imports BrimeVan.FileIO
Imports BrimeVan.Messaging

Partial Public Class Garvolio
    Inherits System.Web.Services.WebService

#Region "Types"

    ''' <summary>
    ''' A value type: placing one in a GarvolioESVTrips array stores a copy, so a later change has
    ''' to be written back through the array index, not through a For Each variable. Unset Date
    ''' fields hold DateTime.MinValue and are still written to the XML.
    ''' </summary>
    Public Structure GarvolioESVTrip
        Public Ritnummer As Integer
        Public Status As String
        Public SV As String
        Public SW As String
        Public TK As Date
        Public Ophaaladres As String
        Public Ophaalstad As String
        Public Bestemming As String
        Public Bestemmingsstad As String
        Public TT As Date
        Public TB As Date
        Public TV As Date
        ''' <summary>
        ''' Planning, Wagen and Route are Integer, so an unset value is sent as 0 and cannot be told
        ''' apart from a real 0.
        ''' </summary>
        Public Planning As Integer
        Public Wagen As Integer
        Public Route As Integer
        Public Opmerking As String
        ''' <summary>
        ''' Each trip carries its own result code, apart from the Resultcode on the wrapping
        ''' GarvolioESVTripsResult. One can report success while the other reports an error.
        ''' </summary>
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' Copying this structure copies only the reference to its array, so two copies share the same
    ''' trip elements.
    ''' </summary>
    Public Structure GarvolioESVTripsResult
        ''' <summary>
        ''' Nothing by default, and then the XML has no GarvolioESVTrips element, while an empty
        ''' array gives an empty element. VB sizes arrays by upper bound, so ReDim
        ''' GarvolioESVTrips(2) holds three trips and ReDim GarvolioESVTrips(-1) holds none.
        ''' </summary>
        Public GarvolioESVTrips() As GarvolioESVTrip
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    Public Structure GarvolioESVmessagesResult
        ''' <summary>
        ''' The Nothing-versus-empty rule for the trips array applies here too. The type name spells
        ''' messages with a lower-case m, and the service description uses that spelling.
        ''' </summary>
        Public GarvolioESVMessages() As GarvolioESVMessage
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' Quantity is Integer while Odometer and Amount are Double. A fractional value put into
    ''' Quantity through CInt or an implicit conversion rounds half to even, so 42.5 becomes 42 and
    ''' 43.5 becomes 44.
    ''' </summary>
    Public Structure GarvolioFuel
        Public Odometer As Double
        Public Amount As Double
        Public Quantity As Integer
    End Structure

    ''' <summary>
    ''' Latitude and Longitude default to 0.0, which is itself a real position, so an unset fix
    ''' cannot be recognised by its value alone.
    ''' </summary>
    Public Structure GarvolioGPS
        Public Latitude As Double
        Public Longitude As Double
        Public Speed As Integer
    End Structure

    ''' <summary>
    ''' Uses ResultCode with a capital C, while most types here use Resultcode. VB treats both
    ''' spellings alike, but XML names are case-sensitive, so clients see different element names.
    ''' </summary>
    Public Structure GarvolioGPSLocation
        Public ThoroughfareName As String
        Public PostalCodeNumber As String
        Public CountryName As String
        Public CountryNameCode As String
        Public LocalityName As String
        Public AdministrativeAreaName As String
        Public StreetNumber As String
        Public ResultCode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' This has the same fields as GarvolioGPSLocation, with Zone_taxi and Zone_ov inserted
    ''' before ResultCode. A change to a shared field in one type is not carried over to the
    ''' other.
    ''' </summary>
    Public Structure GarvolioGPSLocationV2
        Public ThoroughfareName As String
        Public PostalCodeNumber As String
        Public CountryName As String
        Public CountryNameCode As String
        Public LocalityName As String
        Public AdministrativeAreaName As String
        Public StreetNumber As String
        ''' <summary>
        ''' Both zone fields are Integer, so they go out as 0 unless the filling code sets another
        ''' value.
        ''' </summary>
        Public Zone_taxi As Integer
        Public Zone_ov As Integer
        Public ResultCode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' Start hour and minutes are Integer, but end hour and minutes are String, so comparing start
    ''' with end needs a numeric conversion first. Integer.Parse("07") gives 7, while a non-numeric
    ''' or Nothing end value throws.
    ''' </summary>
    Public Structure GarvolioHours
        Public con_mobile_actief As Integer
        Public con_mobile_start_uur As Integer
        Public con_mobile_start_minuten As Integer
        Public con_mobile_einde_uur As String
        Public con_mobile_einde_minuten As String
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' gro_actief is Integer rather than Boolean, so it is serialized as a number and can carry any
    ''' value, not only 0 and 1.
    ''' </summary>
    Public Structure GarvolioLedgerInfo
        Public gro_id As Integer
        Public gro_bdr_id As Integer
        Public gro_grootboek As String
        Public gro_omschrijving As String
        Public gro_actief As Integer
        Public gro_zoeker As String
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' Package is Integer, so it is always written, as 0 when unset. An EmailAddress or Installcode
    ''' left as Nothing is left out of the XML.
    ''' </summary>
    Public Structure GarvolioLicense
        Public Installcode As String
        Public Package As Integer
        Public EmailAddress As String
    End Structure

    ''' <summary>
    ''' The three GarvolioLicense fields come first, in the same order, followed by the issued
    ''' values.
    ''' </summary>
    Public Structure GarvolioLicenseResponse
        Public Installcode As String
        Public Package As Integer
        Public EmailAddress As String
        Public SerialKey As String
        Public Sessions As Integer
        Public Users As Integer
        ''' <summary>
        ''' StartDate and EndDate default to DateTime.MinValue, so a test such as Now &lt;= EndDate
        ''' is False for an EndDate that was never set.
        ''' </summary>
        Public StartDate As Date
        Public EndDate As Date
        ''' <summary>
        ''' Blocked defaults to False, so a response built without setting it reads as not blocked.
        ''' </summary>
        Public Blocked As Boolean
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    Public Structure GarvolioNewsInfo
        Public nie_id As Integer
        Public nie_bericht As String
        Public nie_code As Integer
        ''' <summary>
        ''' Declared as DateTime while the other types use Date. In VB both are System.DateTime, so
        ''' the XML type is the same.
        ''' </summary>
        Public nie_datum As DateTime
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    Public Structure GarvolioNightStatus
        ''' <summary>
        ''' Actief is the only field and there is no result code, so a default instance, with Actief
        ''' False, looks the same as a real False.
        ''' </summary>
        Public Actief As Boolean
    End Structure


    Public Structure GarvolioNotActiveCarsMessage
        ''' <summary>
        ''' Holds one String rather than an array. Splitting "12,15" with Split(","c) gives two
        ''' items, and a trailing comma, as in "12,15,", adds a third, empty item.
        ''' </summary>
        Public CommaSeparatedCars As String
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' Holds one record of pla_ fields. GarvolioPlanningDossier repeats it field for field.
    ''' GarvolioTripExtended has a larger set in a different order, with pla_id as String.
    ''' </summary>
    Public Structure GarvolioPlanning
        ''' <summary>
        ''' Integer here, while GarvolioTicketResponse, GarvolioTicketResponseExternal,
        ''' GarvolioTripStatusInfoResponse and GarvolioTripExtended carry pla_id as String, so
        ''' moving it between them needs a conversion.
        ''' </summary>
        Public pla_id As Integer
        Public pla_bdr_id As Integer
        Public pla_datum As Date
        Public pla_tijdstip As Date
        Public pla_tijdstip_locatie As Date
        Public pla_extern As Integer
        Public pla_taxis As Integer
        Public pla_ophstraat As String
        ''' <summary>
        ''' The number and postcode fields are String, so text such as "12a" or the leading zero in
        ''' "0123" is kept as written, which an Integer would not do.
        ''' </summary>
        Public pla_ophnummer As String
        Public pla_ophnummertoe As String
        Public pla_ophpostcode As String
        Public pla_ophstad As String
        Public pla_oph_land As String
        Public pla_besstraat As String
        Public pla_bestnummer As String
        Public pla_bestnummertoe As String
        Public pla_bestpostcode As String
        Public pla_beststad As String
        Public pla_best_land As String
        Public pla_opmerking As String
        Public pla_rolstoel As Integer
        Public pla_combineren As Integer
        Public pla_lopers As Integer
        Public pla_rollers As Integer
        Public pla_reiziger As Integer
        Public pla_wagen As Integer
        Public pla_chauffeur As Integer
        Public pla_route As Integer
        Public pla_van As Integer
        Public pla_naar As Integer
        Public pla_km_sqr As Double
        Public pla_soortvervoer As String
        Public pla_soortwagen As String
        Public pla_soortrit As String
        Public pla_filter As String
        ''' <summary>
        ''' A Double, so decimal fractions are approximate: 0.1 + 0.2 gives 0.30000000000000004, and
        ''' an equality test of that sum against 0.3 is False.
        ''' </summary>
        Public pla_bedrag As Double
        Public pla_naam_reiziger As String
        Public pla_status As String
        Public pla_telefoon As String
        Public pla_bellen As Integer
        Public pla_voorin As Integer
        Public pla_verwijzer As Integer
        Public pla_reden As Integer
        Public pla_machtiging As String
        Public pla_begeleiding As Integer
        Public pla_tekst As String
        Public pla_rc As Integer
        Public pla_tijdstip_toewijzen As Date
        Public pla_tijdstip_bestemmen As Date
        Public pla_tijdstip_vrijmelden As Date
        Public pla_uzovi As Integer
        Public pla_vlucht As String
        Public pla_iata As String
        Public pla_vluchttijd As Date
        Public pla_planning As Integer
        Public pla_aankomst As Date
        Public pla_pasnummer As String
        Public pla_start_straat As String
        Public pla_start_stad As String
        Public pla_eind_straat As String
        Public pla_eind_stad As String
        Public pla_odo_start As Double
        Public pla_odo_stop As Double
        Public pla_txtext_opmerking As String
        Public pla_txtext_ontvanger As String
        Public pla_txtext_vanaf As Date
        Public pla_txtext_actief As Integer
        Public pla_tvtext_verwacht As Date
        Public pla_soap_status As Integer
        Public pla_extern_ritnummer As Integer
        ''' <summary>
        ''' Unset coordinates stay 0.0, which is a real point, so 0 cannot by itself mark a missing
        ''' location.
        ''' </summary>
        Public pla_oph_latitude As Double
        Public pla_oph_longitude As Double
        Public pla_best_latitude As Double
        Public pla_best_longitude As Double
    End Structure

    ''' <summary>
    ''' This type matches GarvolioPlanning field for field and in the same order, with
    ''' pla_extern_projectnummer added last. A field changed in one type is not changed in the
    ''' other.
    ''' </summary>
    Public Structure GarvolioPlanningDossier
        Public pla_id As Integer
        Public pla_bdr_id As Integer
        Public pla_datum As Date
        Public pla_tijdstip As Date
        Public pla_tijdstip_locatie As Date
        Public pla_extern As Integer
        Public pla_taxis As Integer
        Public pla_ophstraat As String
        Public pla_ophnummer As String
        Public pla_ophnummertoe As String
        Public pla_ophpostcode As String
        Public pla_ophstad As String
        Public pla_oph_land As String
        Public pla_besstraat As String
        Public pla_bestnummer As String
        Public pla_bestnummertoe As String
        Public pla_bestpostcode As String
        Public pla_beststad As String
        Public pla_best_land As String
        Public pla_opmerking As String
        Public pla_rolstoel As Integer
        Public pla_combineren As Integer
        Public pla_lopers As Integer
        Public pla_rollers As Integer
        Public pla_reiziger As Integer
        Public pla_wagen As Integer
        Public pla_chauffeur As Integer
        Public pla_route As Integer
        Public pla_van As Integer
        Public pla_naar As Integer
        Public pla_km_sqr As Double
        Public pla_soortvervoer As String
        Public pla_soortwagen As String
        Public pla_soortrit As String
        Public pla_filter As String
        Public pla_bedrag As Double
        Public pla_naam_reiziger As String
        Public pla_status As String
        Public pla_telefoon As String
        Public pla_bellen As Integer
        Public pla_voorin As Integer
        Public pla_verwijzer As Integer
        Public pla_reden As Integer
        Public pla_machtiging As String
        Public pla_begeleiding As Integer
        Public pla_tekst As String
        Public pla_rc As Integer
        Public pla_tijdstip_toewijzen As Date
        Public pla_tijdstip_bestemmen As Date
        Public pla_tijdstip_vrijmelden As Date
        Public pla_uzovi As Integer
        Public pla_vlucht As String
        Public pla_iata As String
        Public pla_vluchttijd As Date
        Public pla_planning As Integer
        Public pla_aankomst As Date
        Public pla_pasnummer As String
        Public pla_start_straat As String
        Public pla_start_stad As String
        Public pla_eind_straat As String
        Public pla_eind_stad As String
        Public pla_odo_start As Double
        Public pla_odo_stop As Double
        Public pla_txtext_opmerking As String
        Public pla_txtext_ontvanger As String
        Public pla_txtext_vanaf As Date
        Public pla_txtext_actief As Integer
        Public pla_tvtext_verwacht As Date
        Public pla_soap_status As Integer
        Public pla_extern_ritnummer As Integer
        Public pla_oph_latitude As Double
        Public pla_oph_longitude As Double
        Public pla_best_latitude As Double
        Public pla_best_longitude As Double
        ''' <summary>
        ''' String, unlike pla_extern_ritnummer, which is Integer, so it can hold non-numeric text.
        ''' </summary>
        Public pla_extern_projectnummer As String
    End Structure

    ''' <summary>
    ''' Three Integer identifiers with no result code. Each is 0 when not supplied.
    ''' </summary>
    Public Structure GarvolioPortaal
        Public Debiteur As Integer
        Public Gebruiker As Integer
        Public Bedrijf As Integer
    End Structure

    ''' <summary>
    ''' All five fields are String. One left as Nothing is omitted from the XML rather than sent
    ''' empty.
    ''' </summary>
    Public Structure GarvolioSMS
        Public ReceiverPhone As String
        Public ReceiverName As String
        Public SenderName As String
        Public SenderPhone As String
        Public Message As String
    End Structure

    ''' <summary>
    ''' ResultCode and ResultMessage come first here rather than last as in the other types that
    ''' carry them, so they are also the first elements in the XML. ResultCode has a capital C.
    ''' </summary>
    Public Structure GarvolioSubAccount
        Public ResultCode As Integer
        Public ResultMessage As String
        Public Login As String
        Public Password As String
        Public TOSID As String
    End Structure

    ''' <summary>
    ''' bta_iata is Integer while the pla_iata fields in the planning types are String, so moving a
    ''' value between them needs a conversion.
    ''' </summary>
    Public Structure GarvolioTariffInfo
        Public bta_id As Integer
        Public bta_omschrijving As String
        Public bta_soort As Integer
        Public bta_bedrag As Double
        Public bta_extra As Double
        Public bta_web_omschrijving As String
        Public bta_web_redirect As String
        Public bta_km_grens As Double
        Public bta_web_soortvervoer As String
        Public bta_straat As String
        Public bta_nummer As String
        Public bta_postcode As String
        Public bta_stad As String
        Public bta_land As String
        Public bta_vast_omschrijving As String
        Public bta_stad_extra As String
        Public bta_iata As Integer
        Public bta_toelichting_tarief As String
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' TripTime and WaitingTime are Date rather than TimeSpan, so each holds a calendar point. If
    ''' only the clock part is read through TimeOfDay, it stays below 24 hours: 25 minutes fits, but
    ''' 25 hours does not.
    ''' </summary>
    Public Structure GarvolioTaxameter
        Public Odometer As Double
        Public Amount As Double
        Public AmountExtras As Double
        Public Tariff As Integer
        Public TripTime As Date
        Public WaitingTime As Date
        Public LoadedDistance As Double
        Public UnloadedDistance As Double
    End Structure

    ''' <summary>
    ''' The two key-like fields are String and the other data fields are Integer, so an unset
    ''' tcl_debiteur or tcl_tariefcode is sent as 0.
    ''' </summary>
    Public Structure GarvolioTaxisnetClient
        Public tcl_sleutel As String
        Public tcl_filter As String
        Public tcl_debiteur As Integer
        Public tcl_tariefcode As Integer
        Public tcl_tekst As String
        Public tcl_tekst_type As Integer
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' Four Integer fields with no result code, all 0 when unset.
    ''' </summary>
    Public Structure GarvolioTerminal
        Public ID As Integer
        Public Wagen As Integer
        Public Debiteur As Integer
        Public Chauffeur As Integer
    End Structure

    ''' <summary>
    ''' Every field except Resultcode is String, including those that are Date, Integer or Double in
    ''' GarvolioPlanning, such as pla_datum, pla_lopers and pla_odo_start. Their text format is
    ''' whatever the filling code wrote, and a client that parses them must match it.
    ''' </summary>
    Public Structure GarvolioTicketResponse
        Public pla_id As String
        Public pla_extern_ritnummer As String
        Public pla_datum As String
        Public pla_tijdstip As String
        Public pla_tijdstip_bestemmen As String
        Public pla_tijdstip_vrijmelden As String
        Public pla_ophstraat As String
        Public pla_ophnummer As String
        Public pla_ophnummertoe As String
        Public pla_ophpostcode As String
        Public pla_ophstad As String
        Public pla_besstraat As String
        Public pla_bestnummer As String
        Public pla_bestnummertoe As String
        Public pla_bestpostcode As String
        Public pla_beststad As String
        Public pla_opmerking As String
        Public pla_lopers As String
        Public pla_rollers As String
        Public pla_rolstoel As String
        Public pla_soortvervoer As String
        Public pla_soortwagen As String
        Public pla_naam_reiziger As String
        ''' <summary>
        ''' pla_totaal, pla_btw and pla_netto appear only in the ticket and status response types.
        ''' pla_btw_perc and pla_zone_aantal are Double and Integer in GarvolioTripExtended but text
        ''' here.
        ''' </summary>
        Public pla_totaal As String
        Public pla_btw As String
        Public pla_btw_perc As String
        Public pla_netto As String
        Public pla_pasnummer As String
        Public pla_odo_start As String
        Public pla_odo_stop As String
        Public pla_zone_aantal As String
        ''' <summary>
        ''' The bdr_, wag_ and chf_ fields sit in the same flat structure as the pla_ fields, so the
        ''' response is one element with no nested parts.
        ''' </summary>
        Public bdr_bedrijfsnaam As String
        Public bdr_straat As String
        Public bdr_huisnummer As String
        Public bdr_postcode As String
        Public bdr_stad As String
        Public bdr_btwnummer As String
        Public bdr_telefoon As String
        Public bdr_email As String
        Public bdr_kvk As String
        Public wag_kenteken As String
        Public wag_taxis As String
        Public chf_zoeknaam As String
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' The fields match GarvolioTicketResponse up to wag_taxis. Then wag_zoeknaam is inserted
    ''' before chf_zoeknaam, and the chauffeur fields after chf_zoeknaam are additional. Element
    ''' order follows this declaration order.
    ''' </summary>
    Public Structure GarvolioTicketResponseExternal
        Public pla_id As String
        Public pla_extern_ritnummer As String
        Public pla_datum As String
        Public pla_tijdstip As String
        Public pla_tijdstip_bestemmen As String
        Public pla_tijdstip_vrijmelden As String
        Public pla_ophstraat As String
        Public pla_ophnummer As String
        Public pla_ophnummertoe As String
        Public pla_ophpostcode As String
        Public pla_ophstad As String
        Public pla_besstraat As String
        Public pla_bestnummer As String
        Public pla_bestnummertoe As String
        Public pla_bestpostcode As String
        Public pla_beststad As String
        Public pla_opmerking As String
        Public pla_lopers As String
        Public pla_rollers As String
        Public pla_rolstoel As String
        Public pla_soortvervoer As String
        Public pla_soortwagen As String
        Public pla_naam_reiziger As String
        Public pla_totaal As String
        Public pla_btw As String
        Public pla_btw_perc As String
        Public pla_netto As String
        Public pla_pasnummer As String
        Public pla_odo_start As String
        Public pla_odo_stop As String
        Public pla_zone_aantal As String
        Public bdr_bedrijfsnaam As String
        Public bdr_straat As String
        Public bdr_huisnummer As String
        Public bdr_postcode As String
        Public bdr_stad As String
        Public bdr_btwnummer As String
        Public bdr_telefoon As String
        Public bdr_email As String
        Public bdr_kvk As String
        Public wag_kenteken As String
        Public wag_taxis As String
        Public wag_zoeknaam As String
        Public chf_zoeknaam As String
        ''' <summary>
        ''' chf_id, chf_taxis and chf_extern are Integer in an otherwise text-valued type. They are
        ''' always written, as 0 when unset, whereas an unset String field is left out.
        ''' </summary>
        Public chf_id As Integer
        Public chf_taxis As Integer
        Public chf_naam As String
        Public chf_voornaam As String
        Public chf_tussenvoegsel As String
        Public chf_extern As Integer
        Public chf_bsn As String
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' The widest pla_ record here, with fields absent from GarvolioPlanning such as pla_bedrag_1
    ''' to pla_bedrag_5, and a ResultActioncode that no other type has. Field order differs too:
    ''' pla_oph_land follows pla_nss_code here rather than pla_ophstad.
    ''' </summary>
    Public Structure GarvolioTripExtended
        ''' <summary>
        ''' Here pla_id is a String, while GarvolioPlanning uses an Integer. Moving a value
        ''' between the two needs an explicit conversion and a check that the text is numeric.
        ''' </summary>
        Public pla_id As String
        Public pla_bdr_id As Integer
        Public pla_datum As Date
        Public pla_tijdstip As Date
        Public pla_tijdstip_locatie As Date
        Public pla_extern As Integer
        Public pla_taxis As Integer
        Public pla_ophstraat As String
        Public pla_ophnummer As String
        Public pla_ophpostcode As String
        Public pla_ophstad As String
        Public pla_besstraat As String
        Public pla_bestnummer As String
        Public pla_bestpostcode As String
        Public pla_beststad As String
        Public pla_opmerking As String
        Public pla_vervoer As Integer
        Public pla_rolstoel As Integer
        Public pla_combineren As Integer
        Public pla_lopers As Integer
        Public pla_rollers As Integer
        Public pla_reiziger As Integer
        Public pla_wagen As Integer
        Public pla_chauffeur As Integer
        Public pla_route As Integer
        Public pla_van As Integer
        Public pla_naar As Integer
        Public pla_mut As Integer
        Public pla_km_sqr As Double
        Public pla_km_map As Double
        Public pla_hulpstukken As Integer
        Public pla_minuten As Integer
        Public pla_soortvervoer As String
        Public pla_soortwagen As String
        Public pla_soortrit As String
        Public pla_filter As String
        Public pla_bedrag_1 As Double
        Public pla_bedrag_2 As Double
        Public pla_bedrag_3 As Double
        Public pla_bedrag_4 As Double
        Public pla_bedrag_5 As Double
        Public pla_bedrag As Double
        Public pla_naam_reiziger As String
        Public pla_status As String
        Public pla_proces As Integer
        Public pla_telefoon As String
        Public pla_bellen As Integer
        Public pla_voorin As Integer
        Public pla_tarief_bedrijf As Integer
        Public pla_verwijzer As Integer
        Public pla_reden As Integer
        Public pla_machtiging As String
        Public pla_begeleiding As Integer
        Public pla_tekst As String
        Public pla_rc As Integer
        Public pla_lsn As Integer
        Public pla_tijdstip_toewijzen As Date
        Public pla_tijdstip_bestemmen As Date
        Public pla_tijdstip_vrijmelden As Date
        Public pla_vektis As Integer
        Public pla_vektis_subnummer As Integer
        Public pla_uzovi As Integer
        Public pla_ntr As Integer
        Public pla_temp As String
        Public pla_referentie As String
        ''' <summary>
        ''' Double here but String in the ticket and status responses, so a value passed between
        ''' them goes through a text format chosen by the converting code.
        ''' </summary>
        Public pla_btw_perc As Double
        Public pla_vlucht As String
        Public pla_iata As String
        Public pla_vluchttijd As Date
        Public pla_nss_code As String
        Public pla_oph_land As String
        Public pla_best_land As String
        Public pla_ophnummertoe As String
        Public pla_bestnummertoe As String
        Public pla_taxis_export As Integer
        Public pla_taxis_datum As Date
        Public pla_email As String
        Public pla_spoed As Integer
        Public pla_planning As Integer
        Public pla_indicaties As Integer
        Public pla_aankomst As Date
        Public pla_pasnummer As String
        Public pla_start_straat As String
        Public pla_start_stad As String
        Public pla_eind_straat As String
        Public pla_eind_stad As String
        Public pla_odo_start As Double
        Public pla_odo_stop As Double
        Public pla_txtext_opmerking As String
        Public pla_txtext_ontvanger As String
        Public pla_txtext_vanaf As Date
        Public pla_txtext_actief As Integer
        Public pla_tvtext_verwacht As Date
        Public pla_soap_status As Integer
        Public pla_extern_locatie As String
        Public pla_extern_kostenplaats As String
        Public pla_extern_ritnummer As Integer
        Public pla_extern_statuscode As Integer
        Public pla_vip As Integer
        Public pla_oph_latitude As Double
        Public pla_oph_longitude As Double
        Public pla_best_latitude As Double
        Public pla_best_longitude As Double
        Public pla_eigenaar As String
        Public pla_isretour As Integer
        Public pla_isretour_datum As Date
        Public pla_isretour_tijdstip As Date
        Public pla_kopie_ritten As Integer
        Public pla_zone_van As Integer
        Public pla_zone_naar As Integer
        Public pla_zone_aantal As Integer
        ''' <summary>
        ''' These four zone fields are Double, while pla_zone_aantal and the later _aantal fields
        ''' are Integer.
        ''' </summary>
        Public pla_zone_gemeente As Double
        Public pla_zone_begeleiding As Double
        Public pla_zone_familie As Double
        Public pla_zone_passagier As Double
        Public pla_planning_taxis As Integer
        Public pla_planning_chauffeur As Integer
        Public pla_extern_projectnummer As String
        Public pla_nooitplannen As Integer
        Public pla_routesleutel As String
        Public pla_emailassistent As Integer
        Public pla_col_tariefletter As String
        Public pla_subcentrale As Integer
        Public pla_zone_vervoersoort As String
        Public pla_zone_familie_aantal As Integer
        Public pla_zone_begeleiding_aantal As Integer
        Public pla_retour_rbs As Integer
        Public pla_coupon As String
        Public pla_tijdstip_aanrijden As Date
        Public pla_tijdstip_toewijzer As Date
        Public pla_auto_toewijzen As Integer
        Public pla_sms As Integer
        Public pla_smsnummer As String
        Public pla_vrij_factuur1 As String
        Public pla_vrij_factuur2 As String
        Public pla_wachttijd_bedrag As Double
        Public pla_wachttijd_minuten As Integer
        Public pla_belbus As Integer
        Public pla_oph_syn As String
        Public pla_bes_syn As String
        Public pla_barcode As String
        Public pla_wachtseconden As Integer
        Public pla_tijdstip_in_minimaal As Date
        Public pla_tijdstip_in_maximaal As Date
        Public pla_tijdstip_uit_maximaal As Date
        Public pla_auto_start As Integer
        Public pla_auto_einde As Integer
        Public pla_auto_wagen As Integer
        Public pla_auto_prioriteit As Integer
        Public pla_oph_taxizone As Integer
        Public pla_bes_taxizone As Integer
        Public pla_kleur As String
        Public pla_redenloosmelden As String
        Public pla_norm_aanrijkm As Double
        Public pla_norm_aanrijtijd As Integer
        Public pla_norm_segmentkm As Double
        Public pla_norm_segmenttijd As Integer
        Public pla_is_koprit As Integer
        Public pla_is_materiaal As Integer
        Public pla_vlag As Integer
        Public pla_wachtrit As Integer
        Public pla_start_wacht As Date
        Public pla_eind_wacht As Date
        Public pla_start_retour As Date
        Public pla_eind_retour As Date
        Public pla_heenrit As Integer
        Public pla_zitplaats As Integer
        Public pla_alarm As Integer
        Public pla_alarm_verwerkt As Integer
        Public pla_alarm_soort As Integer
        Public pla_alarm_trigger As Integer
        Public pla_alarm_minuten As Integer
        Public pla_zones_extern As Integer
        Public pla_centralist_trigger As Integer
        Public pla_centralist_trigger_teller As Integer
        Public pla_begeleider As Integer
        Public pla_bedrag_opd As Double
        Public pla_bedrag_onder As Double
        Public pla_beladen_minuten As Integer
        Public pla_onbeladen_minuten As Integer
        Public pla_beladen_km As Double
        Public pla_onbeladen_km As Double
        Public pla_tx_payment_type As Integer
        Public pla_tx_stop_type As Integer
        Public pla_tx_max_speed As Integer
        Public pla_tx_beladen As Integer
        Public pla_tx_arrival_stop As Integer
        Public pla_tx_paid_amount As Double
        Public pla_tx_paid_extra As Double
        ''' <summary>
        ''' ResultActioncode sits between Resultcode and ResultMessage and defaults to 0 when not
        ''' set.
        ''' </summary>
        Public Resultcode As Integer
        Public ResultActioncode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' As in GarvolioTicketResponse, all trip fields are strings. The differences are that
    ''' pla_extern replaces pla_extern_ritnummer and that the status, planning, route and
    ''' pla_eigenaar fields follow pla_zone_aantal.
    ''' </summary>
    Public Structure GarvolioTripStatusInfoResponse
        Public pla_id As String
        ''' <summary>
        ''' String here, while pla_extern in GarvolioPlanning and GarvolioTripExtended is Integer.
        ''' </summary>
        Public pla_extern As String
        Public pla_datum As String
        Public pla_tijdstip As String
        Public pla_tijdstip_bestemmen As String
        Public pla_tijdstip_vrijmelden As String
        Public pla_ophstraat As String
        Public pla_ophnummer As String
        Public pla_ophnummertoe As String
        Public pla_ophpostcode As String
        Public pla_ophstad As String
        Public pla_besstraat As String
        Public pla_bestnummer As String
        Public pla_bestnummertoe As String
        Public pla_bestpostcode As String
        Public pla_beststad As String
        Public pla_opmerking As String
        Public pla_lopers As String
        Public pla_rollers As String
        Public pla_rolstoel As String
        Public pla_soortvervoer As String
        Public pla_soortwagen As String
        Public pla_naam_reiziger As String
        Public pla_totaal As String
        Public pla_btw As String
        Public pla_btw_perc As String
        Public pla_netto As String
        Public pla_pasnummer As String
        Public pla_odo_start As String
        Public pla_odo_stop As String
        Public pla_zone_aantal As String
        Public pla_status As String
        Public pla_planning As String
        Public pla_planning_taxis As String
        Public pla_planning_chauffeur As String
        Public pla_route As String
        Public pla_van As String
        Public pla_naar As String
        Public pla_eigenaar As String
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure


    ''' <summary>
    ''' Imei is String, so leading zeros and its full length are kept. The other four fields are
    ''' Integer and default to 0.
    ''' </summary>
    Public Structure GarvolioWagen
        Public Imei As String
        Public ID As Integer
        Public Bedrijf As Integer
        Public Datacom As Integer
        Public GPS As Integer
    End Structure


    ''' <summary>
    ''' The lower-case resultcode and resultmessage give XML element names that differ from the
    ''' Resultcode used by most other types, so a client matching names exactly has to handle both.
    ''' </summary>
    Public Structure GarvolioZIP
        Public str_id As Integer
        Public str_wijkcode As String              ' volgens Nieuw wijkindeling en volgens Post!
        Public str_lettercombinatie As String      ' Is een deel van het pk van Post
        ''' <summary>
        ''' Both are Integer, so a value with a letter suffix cannot be stored in them, and nothing
        ''' in the structure orders one against the other.
        ''' </summary>
        Public str_huisnr_van As Integer
        Public str_huisnr_tm As Integer
        Public str_reeksindicatie As String
        Public str_straatnaam As String            ' volgens CBS
        Public str_straatnaam_ptt As String        ' volgens PTT
        Public str_straatnaam_nen As String
        Public str_plaatsnaam As String            ' volgens CBS
        Public str_plaatsnaam_ptt As String        ' volgens PTT
        Public str_gemeentenaam As String          ' volgens CBS
        Public str_gemeentecode As Integer         ' volgens CBS
        Public str_cebucocode As Integer
        Public str_provincienaam As String
        Public str_zone As Integer
        Public resultcode As Integer
        Public resultmessage As String
    End Structure

    ''' <summary>
    ''' Position and ShowPosition default to 0 and False when unset. ResultCode here has a capital
    ''' C.
    ''' </summary>
    Public Structure GarvolioZoneConfirmation
        Public Position As Integer
        Public ShowPosition As Boolean
        Public ResultCode As Integer
        Public ResultMessage As String
    End Structure

    ''' <summary>
    ''' Items in GarvolioZoneMessageResult are copies of this value type, so changing one after it
    ''' is in the array means writing it back through the index.
    ''' </summary>
    Public Structure GarvolioZoneMessage
        Public Counter As Integer
        Public Zone As Integer
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

    Public Structure GarvolioZoneMessageResult
        ''' <summary>
        ''' Each GarvolioZoneMessage has its own Resultcode next to the one on this wrapper. One
        ''' can report success while an item reports an error.
        ''' </summary>
        Public GarvolioZoneMessages() As GarvolioZoneMessage
        Public Resultcode As Integer
        Public ResultMessage As String
    End Structure

#End Region

End Class
