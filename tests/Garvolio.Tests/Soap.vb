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

    Public Function Field(result As XElement, name As String) As String
        Return result.Element(Ns + name)?.Value
    End Function
End Module
