''' <summary>
''' Calls a served research service over SOAP, as the research pane does: one method in the
''' urn:Microsoft.Search namespace, with at most one string argument, answering a string.
''' </summary>
Public Module SoapClient
    Private ReadOnly Search As XNamespace = "urn:Microsoft.Search"

    Public Function CallService(ByVal path As String, ByVal method As String, _
                                Optional ByVal argumentName As String = Nothing, Optional ByVal argument As String = "") As String
        Dim body As New XElement(Search + method)
        If argumentName IsNot Nothing Then body.Add(New XElement(Search + argumentName, argument))
        Dim envelope As XElement = <soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body><%= body %></soap:Body></soap:Envelope>
        Dim request As New HttpRequestMessage(HttpMethod.Post, "http://127.0.0.1:8080/" & path)
        request.Headers.Add("SOAPAction", """urn:Microsoft.Search/" & method & """")
        request.Content = New StringContent(envelope.ToString(), Encoding.UTF8, "text/xml")
        Dim answer As String = New HttpClient().Send(request).Content.ReadAsStringAsync().Result
        Return XDocument.Parse(answer).Descendants(Search + (method & "Result")).Single().Value
    End Function

    ''' <summary>
    ''' A query packet with its query text, the name of the asking application and, inside Query,
    ''' any further elements.
    ''' </summary>
    Public Function QueryPacket(ByVal queryText As String, ByVal applicationName As String, ByVal ParamArray extra() As XElement) As String
        Return (<QueryPacket xmlns="urn:Microsoft.Search.Query">
                    <Query>
                        <Context>
                            <QueryText><%= queryText %></QueryText>
                            <OfficeContext xmlns="urn:Microsoft.Search.Query.Office.Context">
                                <Name><%= applicationName %></Name>
                            </OfficeContext>
                        </Context>
                        <%= extra %>
                    </Query>
                </QueryPacket>).ToString()
    End Function

    ''' <summary>
    ''' The elements under root with this local name, whatever their namespace.
    ''' </summary>
    Public Function Named(ByVal root As XElement, ByVal localName As String) As IEnumerable(Of XElement)
        Return root.Descendants().Where(Function(element) element.Name.LocalName = localName)
    End Function
End Module
