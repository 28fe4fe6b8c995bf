' Stand-in for a reverse-geocoding server (none can be had here). It answers GET ?q=LAT,LON with
' XML holding the tags that RequestGarvolioAddressFromGPS reads, for the nearest place in
' places.csv; code 602 when the coordinates cannot be read.
Imports System.Globalization

Public Class Geocoder
    Private ReadOnly Places As String()()

    Public Sub New(dataFile As String)
        Places = IO.File.ReadAllLines(dataFile).Skip(1).Where(Function(line) line <> "").Select(Function(line) line.Split(";"c)).ToArray()
    End Sub

    Public Sub Listen(port As Integer)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As Byte() = Encoding.UTF8.GetBytes(Answer(context.Request.QueryString("q")))
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.KeepAlive = False
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Public Function Answer(query As String) As String
        Dim parts As String() = If(query, "").Replace(" ", "").Split(","c)
        Dim latitude, longitude As Double
        If parts.Length <> 2 OrElse Not Double.TryParse(parts(0), NumberStyles.Float, CultureInfo.InvariantCulture, latitude) OrElse
           Not Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, longitude) Then
            Return "<?xml version=""1.0"" encoding=""UTF-8""?><kml><Response><Status><code>602</code></Status></Response></kml>"
        End If
        Dim place As String() = Places.OrderBy(Function(p) Distance(latitude, longitude, Double.Parse(p(7), CultureInfo.InvariantCulture), Double.Parse(p(8), CultureInfo.InvariantCulture))).First()
        Dim x As New XElement("kml", New XElement("Response",
            New XElement("name", query), New XElement("Status", New XElement("code", 200)),
            New XElement("Placemark", New XElement("address", $"{place(0)} {place(1)}, {place(2)} {place(3)}, {place(6)}"),
                New XElement("AddressDetails", New XElement("Country",
                    New XElement("CountryNameCode", place(5)), New XElement("CountryName", place(6)),
                    New XElement("AdministrativeArea", New XElement("AdministrativeAreaName", place(4)),
                        New XElement("Locality", New XElement("LocalityName", place(3)),
                            New XElement("Thoroughfare", New XElement("ThoroughfareName", place(0)), New XElement("StreetNumber", place(1))),
                            New XElement("PostalCode", New XElement("PostalCodeNumber", place(2))))))))))
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & x.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Shared Function Distance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        ' Haversine great-circle distance in kilometres.
        Dim rad As Double = Math.PI / 180
        Dim a As Double = Math.Sin((lat2 - lat1) * rad / 2) ^ 2 + Math.Cos(lat1 * rad) * Math.Cos(lat2 * rad) * Math.Sin((lon2 - lon1) * rad / 2) ^ 2
        Return 6371 * 2 * Math.Asin(Math.Sqrt(a))
    End Function
End Class
