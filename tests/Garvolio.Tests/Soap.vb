' Calls the running service's web methods over SOAP 1.1.
Imports System.Net.Http

Public Module Soap
    Public ReadOnly Ns As XNamespace = "http://td.dispatchsoap.example/"
    Private ReadOnly Client As New HttpClient()

    ''' <summary>Posts one SOAP call; each argument is a name and a value or an XElement list.</summary>
    Public Function [Call](method As String, ParamArray args() As Object) As XElement
        Dim body As New XElement(Ns + method)
        For i As Integer = 0 To args.Length - 1 Step 2
            body.Add(New XElement(Ns + CStr(args(i)), args(i + 1)))
        Next
        Dim soapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim envelope As New XDocument(New XElement(soapNs + "Envelope", New XElement(soapNs + "Body", body)))
        Dim request As New HttpRequestMessage(HttpMethod.Post, "http://127.0.0.1:8080/Garvolio.asmx")
        request.Content = New StringContent(envelope.ToString(), Text.Encoding.UTF8, "text/xml")
        request.Headers.Add("SOAPAction", """http://td.dispatchsoap.example/" & method & """")
        Dim answer As String = Client.Send(request).Content.ReadAsStringAsync().Result
        Return XDocument.Parse(answer).Descendants(Ns + (method & "Result")).Single()
    End Function

    Private ReadOnly Wsdl As New Lazy(Of XDocument)(Function() XDocument.Parse(Client.GetStringAsync("http://127.0.0.1:8080/Garvolio.asmx?wsdl").Result))

    ''' <summary>
    ''' Every field of one of the service's structures, in the WSDL's order: the given name, value
    ''' pairs, the rest empty (strings), 0 (numbers) or a fixed day (dates).
    ''' </summary>
    Public Function Struct(typeName As String, ParamArray pairs() As Object) As XElement()
        Dim xs As XNamespace = "http://www.w3.org/2001/XMLSchema"
        Dim given As New Dictionary(Of String, Object)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            given(CStr(pairs(i))) = pairs(i + 1)
        Next
        Dim type = Wsdl.Value.Descendants(xs + "complexType").First(Function(t) CStr(t.Attribute("name")) = typeName)
        Return type.Descendants(xs + "element").Select(Function(e)
            Dim name As String = CStr(e.Attribute("name")), kind As String = CStr(e.Attribute("type"))
            Dim value As Object = If(given.ContainsKey(name), given(name), If(kind = "s:string", "", If(kind = "s:dateTime", "2026-12-20T10:00:00", "0")))
            Return New XElement(Ns + name, value)
        End Function).ToArray()
    End Function

    ''' <summary>The service's folder (src/), found upward from the tests' own folder.</summary>
    Public Function SourceFolder() As String
        Dim folder As String = AppContext.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(folder, "src", "Garvolio.asmx"))
            folder = IO.Path.GetDirectoryName(folder.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        Return IO.Path.Combine(folder, "src")
    End Function

    ''' <summary>Calls a web method with the seeded terminal's login (terminal 12) before the arguments.</summary>
    Public Function Ask(method As String, ParamArray args() As Object) As XElement
        Return [Call](method, New Object() {"Terminal", "12", "Logincode", "4712", "Password", "secret"}.Concat(args).ToArray())
    End Function

    Public Function Gps(latitude As String, longitude As String) As XElement()
        Return Struct("GarvolioGPS", "Latitude", latitude, "Longitude", longitude, "Speed", 30)
    End Function

    Public Function Field(result As XElement, name As String) As String
        Return result.Element(Ns + name)?.Value
    End Function
End Module
